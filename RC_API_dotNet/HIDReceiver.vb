' Wraps one receiver, identified by its serial, on the HID handle shared by the parent HIDDevices,
' and passes each call to that handle with the serial. Starting polling first pushes the parent's
' stored modes to the device. The current polling mode is remembered, so a channel change can stop
' polling, switch and restart in the same mode.
Option Explicit On
Option Strict On

Imports DalveRix

Friend Class HIDReceiver
    Implements iReceiver

    Private oHID As HIDDevice       ' HID Device
    Private oParent As HIDDevices   ' Parent object
    Private sSerial As String       ' Serial number
    ''' <summary>
    ''' Holds the last valid-answer string given to StartCorrectPolling, which is reused when a
    ''' channel change restarts correct polling.
    ''' </summary>
    Private sValid As String = ""
    Private _Channel As String
    Private bChannelRead As Boolean = False

    Public Event Feedback As iReceiver.FeedbackEventHandler Implements iReceiver.Feedback
    Public Event PacketError As iReceiver.PacketErrorEventHandler Implements iReceiver.PacketError
    Public Event Response As iReceiver.ResponseEventHandler Implements iReceiver.Response
    Private Enum ePollingMode
        Closed
        Standard
        Correct
    End Enum

    Private iPollingMode As ePollingMode = ePollingMode.Closed

    Public Event TestData As iReceiver.TestDataEventHandler Implements iReceiver.TestData
    Public Event UserData As iReceiver.UserDataEventHandler Implements iReceiver.UserData

    Public Sub New(ByVal Parent As HIDDevices, ByVal SerialNumber As String)
        ' The handle is captured once, so if the parent later replaces its oHID, this receiver
        ' keeps using the old one.
        oHID = Parent.oHID
        oParent = Parent
        sSerial = SerialNumber
    End Sub

    Public Sub Disconnect()
        EndPolling()
    End Sub

    Public Property Channel() As String Implements iReceiver.Channel
        Get
            If bChannelRead Then
                Return _Channel
            Else
                _Channel = oHID.GetRFChannel(sSerial)
                bChannelRead = True
                Return _Channel
            End If
        End Get
        Set(ByVal Value As String)
            ' Non-numeric values are ignored and make no device call. PadLeft never truncates, so
            ' "123" goes out as "123". The Standard restart below calls the handle directly
            ' without re-pushing the parent's modes.
            If IsNumeric(Value) Then
                ' changes an RF channel
                If iPollingMode = ePollingMode.Correct Then
                    oHID.EndCorrectPolling(sSerial)
                ElseIf iPollingMode = ePollingMode.Standard Then
                    oHID.StopPolling(sSerial)
                End If
                ' The value is sent as a two-digit integer, e.g. "7" goes out as "07".
                ' _Channel takes the channel the receiver now holds, "007", as a first read would give.
                oHID.SetRFChannel(sSerial, CStr(CInt(Value)).PadLeft(2, "0"c))
                ' bChannelRead is not set here, so if the getter never ran, its first call still
                ' queries the device and replaces this value.
                _Channel = oHID.GetRFChannel(sSerial)
                If iPollingMode = ePollingMode.Correct Then
                    ' This uses the stored sValid cast straight to chars, while
                    ' StartCorrectPolling first passes it through ASCII encoding, where a
                    ' non-ASCII character such as é becomes ?.
                    oHID.StartCorrectPolling(CType(sValid, Char()), sSerial)
                ElseIf iPollingMode = ePollingMode.Standard Then
                    oHID.StartPolling(sSerial)
                End If
            End If

        End Set
    End Property

    Public Function Close() As Boolean Implements iReceiver.Close
        Disconnect()
        ' HIDDevice.HIDReceivers holds the library's own receiver objects, and every one whose
        ' serial matches is closed; True is returned whatever happened.
        For Each oReceiver As Global.HIDReceiver In HIDDevice.HIDReceivers
            If oReceiver.serialNumber = sSerial Then oReceiver.Close()
        Next
        Return True
    End Function

    Public ReadOnly Property Description() As String Implements iReceiver.Description
        Get

        End Get
    End Property

    Public Function EndPolling() As Boolean Implements iReceiver.EndPolling
        iPollingMode = ePollingMode.Closed
        ' The mode becomes Closed before the call, so it stays Closed even if stopping fails.
        ' Success here is a return of 1, whereas ConnectToHID treats 0 as success.
        Return oHID.StopPolling(sSerial) = 1
    End Function


    Public ReadOnly Property IsOpen() As Boolean Implements iReceiver.IsOpen
        Get
            Return True
        End Get
    End Property

    Public Function Open() As Boolean Implements iReceiver.Open

    End Function


    Public ReadOnly Property SerialNumber() As String Implements iReceiver.SerialNumber
        Get
            Return sSerial
        End Get
    End Property

    Public Function StartCorrectPolling(ByVal Valid As String) As Boolean Implements iReceiver.StartCorrectPolling
        ' Only ReceiveMode is pushed in this mode, so the advanced mode, zero-based and duplicate
        ' settings stay as the device last had them.
        iPollingMode = ePollingMode.Correct
        sValid = Valid
        oHID.SetReceiveMode(sSerial, oParent.ReceiveMode)
        Return oHID.StartCorrectPolling(System.Text.Encoding.ASCII.GetChars(System.Text.Encoding.ASCII.GetBytes(Valid)), sSerial)
    End Function

    ''' <summary>
    ''' This method serves both StartPolling and StartUserDataPolling. All four parent settings are
    ''' pushed before starting, and the mode is set to Standard even if StartPolling then fails.
    ''' </summary>
    Public Function StartPolling() As Boolean Implements iReceiver.StartPolling, iReceiver.StartUserDataPolling
        oHID.SetReceiveMode(sSerial, oParent.ReceiveMode)
        oHID.SetAdvReceiveMode(sSerial, oParent.AdvancedReceiveMode)
        oHID.SetZeroBased(sSerial, oParent.ZeroBased)
        oHID.SetAllowDuplicates(sSerial, oParent.AllowDuplicates)
        iPollingMode = ePollingMode.Standard
        Return oHID.StartPolling(sSerial)
    End Function


    Public ReadOnly Property [Type]() As String Implements iReceiver.[Type]
        Get
            Return oHID.GetType(sSerial)
        End Get
    End Property

    ''' <summary>
    ''' Returns the same serial as SerialNumber.
    ''' </summary>
    Public ReadOnly Property USBSerialNumber() As String Implements iReceiver.USBSerialNumber
        Get
            Return sSerial
        End Get
    End Property

    Public ReadOnly Property UserArea() As String Implements iReceiver.UserArea
        Get
            Return oHID.GetUserArea(sSerial)
        End Get
    End Property


    Public ReadOnly Property Version() As String Implements iReceiver.Version
        Get
            Return oHID.GetVersion(sSerial)
        End Get
    End Property

End Class
