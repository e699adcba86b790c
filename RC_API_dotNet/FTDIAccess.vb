''' <summary>
''' The FTDI D2XX driver (ftd2xx.dll) and the kernel32 event calls that FTDIReceiver and Poll
''' use. Handles are Integers. The driver fills string buffers in place; as Mono does not marshal
''' VB's ByRef String (VBByRefStr), the functions below that take them pass a byte copy and
''' return the text ByRef, at the buffer's own length.
''' </summary>
Module FTDIAccess

    ''' <summary>
    ''' Module-level fields, so one value is shared by every caller in the process.
    ''' </summary>
    Public FT_Status As Integer
    Public FT_Description As String

    ''' <summary>
    ''' The D2XX EEPROM header and the fields common to every chip; the four strings come back
    ''' in FT_EE_ReadEx's own buffers.
    ''' </summary>
    Public Structure FT_PROGRAM_DATA
        Public Signature1 As Integer
        Public Signature2 As Integer
        Public Version As Integer
        ''' <summary>
        ''' VendorId and ProductId are signed 16-bit, so an ID of &amp;H8000 or above reads as a
        ''' negative number; for example, &amp;H8000 reads -32768.
        ''' </summary>
        Public VendorId As Short
        Public ProductId As Short
        ''' <summary>
        ''' These pointer fields use IntPtr so the structure keeps the native layout at either
        ''' pointer size. The text is taken from the separate buffers instead.
        ''' </summary>
        Public Manufacturer As IntPtr
        Public ManufacturerId As IntPtr
        Public Description As IntPtr
        Public SerialNumber As IntPtr
        Public MaxPower As Short
        Public PnP As Short
        Public SelfPowered As Short
        Public RemoteWakeup As Short
    End Structure

    ''' <summary>
    ''' Same export as FT_ListDevicesByIndex. Flags decides whether the driver writes a count here
    ''' or a string into a buffer.
    ''' </summary>
    Public Declare Function FT_GetNumberOfDevices Lib "ftd2xx.dll" Alias "FT_ListDevices" (ByRef NumberOfDevices As Integer, ByVal Unused As String, ByVal Flags As Integer) As Integer
    ''' <summary>
    ''' Passing b(0) ByRef hands the driver the address of the array's first byte, so it fills the
    ''' whole array in place.
    ''' </summary>
    Private Declare Function FT_ListDevicesByIndex Lib "ftd2xx.dll" Alias "FT_ListDevices" (ByVal Index As Integer, ByRef Buffer As Byte, ByVal Flags As Integer) As Integer
    Public Declare Function FT_OpenByDescription Lib "ftd2xx.dll" Alias "FT_OpenEx" (ByVal Description As String, ByVal Flags As Integer, ByRef Handle As Integer) As Integer
    Public Declare Function FT_OpenByIndex Lib "ftd2xx.dll" Alias "FT_Open" (ByVal Index As Integer, ByRef Handle As Integer) As Integer
    Private Declare Function FT_EE_ReadExBytes Lib "ftd2xx.dll" Alias "FT_EE_ReadEx" (ByVal Handle As Integer, ByRef Data As FT_PROGRAM_DATA, ByRef Manufacturer As Byte, ByRef ManufacturerId As Byte, ByRef Description As Byte, ByRef SerialNumber As Byte) As Integer
    ''' <summary>
    ''' The driver may write up to DataLength bytes, so the buffer made from Data must be at least
    ''' that long.
    ''' </summary>
    Private Declare Function FT_EE_UAReadBytes Lib "ftd2xx.dll" Alias "FT_EE_UARead" (ByVal Handle As Integer, ByRef Data As Byte, ByVal DataLength As Integer, ByRef BytesRead As Integer) As Integer
    Public Declare Function FT_Close Lib "ftd2xx.dll" (ByVal Handle As Integer) As Integer
    Public Declare Function FT_ResetDevice Lib "ftd2xx.dll" (ByVal Handle As Integer) As Integer
    Public Declare Function FT_SetDataCharacteristics Lib "ftd2xx.dll" (ByVal Handle As Integer, ByVal WordLength As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As Integer
    Public Declare Function FT_SetTimeouts Lib "ftd2xx.dll" (ByVal Handle As Integer, ByVal ReadTimeout As Integer, ByVal WriteTimeout As Integer) As Integer
    Public Declare Function FT_SetBaudRate Lib "ftd2xx.dll" (ByVal Handle As Integer, ByVal BaudRate As Integer) As Integer
    Public Declare Function FT_Purge Lib "ftd2xx.dll" (ByVal Handle As Integer, ByVal Mask As Integer) As Integer
    Public Declare Function FT_Write_Bytes Lib "ftd2xx.dll" Alias "FT_Write" (ByVal Handle As Integer, ByRef Buffer As Byte, ByVal BytesToWrite As Integer, ByRef BytesWritten As Integer) As Integer
    ''' <summary>
    ''' BytesReturned can be lower than BytesToRead when the read timeout set by FT_SetTimeouts
    ''' expires first.
    ''' </summary>
    Public Declare Function FT_Read_Bytes Lib "ftd2xx.dll" Alias "FT_Read" (ByVal Handle As Integer, ByRef Buffer As Byte, ByVal BytesToRead As Integer, ByRef BytesReturned As Integer) As Integer
    ''' <summary>
    ''' The driver signals this kernel32 event when any condition in EventMask occurs, which
    ''' WaitForMultipleObjects then picks up.
    ''' </summary>
    Public Declare Function FT_SetEventNotification Lib "ftd2xx.dll" (ByVal Handle As Integer, ByVal EventMask As Integer, ByVal EventHandle As Integer) As Integer

    Public Declare Function SetEvent Lib "kernel32" (ByVal EventHandle As Integer) As Integer
    ''' <summary>
    ''' EventHandles is the first element of an array of Count handles. With WaitAll False, the call
    ''' returns as soon as any one is signalled or the timeout passes.
    ''' </summary>
    Public Declare Function WaitForMultipleObjects Lib "kernel32" (ByVal Count As Integer, ByRef EventHandles As Integer, ByVal WaitAll As Boolean, ByVal Milliseconds As Integer) As Integer

    ''' <summary>
    ''' Adds a null terminator, so "ABC" gives 4 bytes with a trailing 0. The caller's string length
    ''' therefore sets the buffer size the driver can fill.
    ''' </summary>
    Private Function Bytes(ByVal Text As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(Text & vbNullChar)
    End Function

    Private Function Text(ByVal Buffer() As Byte) As String
        ' Drops only the final byte, not everything after the first null. So "   " filled with
        ' "AB" comes back as "AB" plus a null, and an empty string gives "".
        Return System.Text.Encoding.Default.GetString(Buffer, 0, Buffer.Length - 1)
    End Function

    Public Function FT_GetDeviceString(ByVal Index As Integer, ByRef Buffer As String, ByVal Flags As Integer) As Integer
        Dim b() As Byte = Bytes(Buffer)
        FT_GetDeviceString = FT_ListDevicesByIndex(Index, b(0), Flags)
        Buffer = Text(b)
    End Function

    Public Function FT_EE_ReadEx(ByVal Handle As Integer, ByRef Data As FT_PROGRAM_DATA, ByRef Manufacturer As String, ByRef ManufacturerId As String, ByRef Description As String, ByRef SerialNumber As String) As Integer
        ' Each buffer is sized from its own argument, so callers pre-size all four strings.
        Dim m() As Byte = Bytes(Manufacturer), mi() As Byte = Bytes(ManufacturerId), d() As Byte = Bytes(Description), s() As Byte = Bytes(SerialNumber)
        FT_EE_ReadEx = FT_EE_ReadExBytes(Handle, Data, m(0), mi(0), d(0), s(0))
        Manufacturer = Text(m) : ManufacturerId = Text(mi) : Description = Text(d) : SerialNumber = Text(s)
    End Function

    Public Function FT_EE_UARead(ByVal Handle As Integer, ByRef Data As String, ByVal DataLength As Integer, ByRef BytesRead As Integer) As Integer
        Dim b() As Byte = Bytes(Data)
        FT_EE_UARead = FT_EE_UAReadBytes(Handle, b(0), DataLength, BytesRead)
        Data = Text(b)
    End Function

End Module
