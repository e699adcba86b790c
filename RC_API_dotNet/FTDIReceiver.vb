' Wraps one USB receiver reached through the FTDIAccess calls. The constructor reads the EEPROM
' description and serial number of the device at a given index. Open then reopens the device,
' reads a receiver id from the user area and, for RF types, probes the baud rate to tell the newer
' protocol from the legacy one. Commands are STX…ETX byte frames sent by Write and answered
' through Read; both call Open first, so the device is opened on first use. StartPolling or
' StartCorrectPolling configure the receiver and start a thread that splits incoming text into
' fixed-length frames for the Poll object; EndPolling stops that thread before sending the stop
' commands.
Imports DalveRix

Friend Class FTDIReceiver

#Region "Declarations"

    ''' <summary>
    ''' Index used by FT_OpenByIndex in Open; stays 0 when the constructor returns early.
    ''' </summary>
    Private _Index As Integer = 0
    ''' <summary>
    ''' Filled only when the Type property is read. Channel and PollThread read this field directly
    ''' and rely on Open having evaluated Me.Type first.
    ''' </summary>
    Private _Type As String = ""
    Private _Description As String = ""
    Private _Channel As String = "n/a"
    Private _USBSerialNumber As String = ""
    Private _ReceiverId As String = ""
    ''' <summary>
    ''' After the constructor this holds the handle of a device that was already closed; Open
    ''' overwrites it with the handle from FT_OpenByIndex.
    ''' </summary>
    Private _Handle As Integer = 0
    Private _Version As String = "n/a"
    ''' <summary>
    ''' Becomes True once Open has run the RF baud probe. Later opens choose the baud rate from
    ''' _IsLegacy alone.
    ''' </summary>
    Private _RFVersionDetermined As Boolean = False
    Private _IsOpen As Boolean = False
    ''' <summary>
    ''' True for IR receivers and for RF receivers that answered only at 57600 baud. It selects the
    ''' older command set in Channel, StartPolling, StartCorrectPolling, PollThread and EndPolling.
    ''' </summary>
    Private _IsLegacy As Boolean = False
    ''' <summary>
    ''' Records whether the last mode switch sent was the command-mode frame. SetCommandMode and
    ''' SetDataMode send nothing when the flag already matches.
    ''' </summary>
    Private _InCommandMode As Boolean = False

    Private _RcvEvent As Integer
    Private _StopEvent As Integer
    Private _ExitEvent As Integer
    ''' <summary>
    ''' Order matters: PollThread passes element 0 with a count of 2, so only the receive and stop
    ''' events can end its wait.
    ''' </summary>
    Private _EventHandles(2) As Integer
    Private _PollingOpen As Boolean = False
    ''' <summary>
    ''' Holds the trailing piece of the last read that did not form a complete frame; PollThread
    ''' prepends it to the next read.
    ''' </summary>
    Private _PollBuffer As String = ""
    Private _Poll As Poll = Nothing
    Private _PollThread As System.Threading.Thread

    'Class constants

    Private Const MAXRETRIES = 3

    Private Const CharSTX As Integer = &H2
    Private Const CharETX As Integer = &H3
    Private Const CharACK As Integer = &H6
    Private Const CharNAK As Integer = &H15

    ''' <summary>
    ''' Several legacy command letters share values with the poll-mode letters further down (99,
    ''' 100, 109, 112, 117), so a byte's meaning depends on its position in the frame.
    ''' </summary>
    Private Const CommandConfigure = 99 'ASCII c
    Const ModeSetConfiguration = 48 'ASCII 0
    Const ModeGetConfiguration = 49 'ASCII 1
    Private Const CommandPoll = 112 'ASCII p
    Const ModeStopPoll = 48 'ASCII 0
    Const ModeStartPoll = 49 'ASCII 1
    Const ModeStartCorrectPoll = 50 'ASCII 2
    Const ModeStreamData = 115 'ASCII s
    Const ModeTestData = 116 'ASCII t
    Private Const CommandMatch = 109 'ASCII m
    Const ModeStopMatching = 48
    Const ModeStartMatching = 49
    Private Const CommandData = 100
    Private Const CommandUserData = 101 'ASCII e
    Const ModeAllowUserData = 49
    Const ModeDenyUserData = 48
    Private Const CommandUserDataAck = 117
    Private Const CommandVersion = 118 'ASCII v
    Const ModeGetVersion = 48
    Private Const CommandKeypadEE = 117 'ACSII u
    Const ModeSetKeypadEE = 48
    Const ModeGetKeypadEE = 49

    'New receiver poll mode commands
    Private Const CommandAllOffOn = 51 'ASCII 3
    ''' <summary>
    ''' These letters go in byte 2, after the 'p' poll byte. For example,
    ''' EnablePollMode(CommandKeyData) sends STX 'p' 'k' '1' ETX.
    ''' </summary>
    Private Const CommandCommandDataMode = 99 'ASCII c
    Private Const CommandKeyData = 107 'ASCII k
    Private Const CommandMultiDigit = 109 'ASCII m
    Private Const CommandPresentation = 112 'ASCII p
    Private Const CommandSingleDigitTestData = 116 'ASCII t
    Private Const CommandQuestionData = 113 'ASCII q
    Private Const CommandAlphaData = 97 'ASCII a
    Private Const CommandStreamData = 122 'ASCII z
    Private Const CommandCorrectPollData = 100 'ASCII d
    Private Const CommandMultiDigitTestData = 120 'ASCII x
    Private Const CommandSpecialUserDataAck = 117 'ASCII u
    Const ModeAllow = 49
    Const ModeDeny = 48
    Const ModeCommand = 48
    Const ModeData = 49
    Const ModeDisableAll = 48
    Const ModeEnableAll = 49

    'Class-level Command Strings
    Private RcvrCommandStartPoll() As Byte = {CharSTX, CommandPoll, ModeStartPoll, CharETX}
    Private RcvrCommandStartPollNoAck() As Byte = {CharSTX, CommandPoll, ModeStreamData, CharETX}
    Private RcvrCommandStartPollTest() As Byte = {CharSTX, CommandPoll, ModeTestData, 48, 53, 48, 48, CharETX}
    Private RcvrCommandEndPoll() As Byte = {CharSTX, CommandPoll, ModeStopPoll, CharETX}
    Private RcvrCommandStartUserData() As Byte = {CharSTX, CommandUserData, ModeAllowUserData, CharETX}
    Private RcvrCommandEndUserData() As Byte = {CharSTX, CommandUserData, ModeDenyUserData, CharETX}
    Private RcvrCommandStartMatch() As Byte = {CharSTX, CommandMatch, ModeStartMatching, CharETX}
    Private RcvrCommandEndMatch() As Byte = {CharSTX, CommandMatch, ModeStopMatching, CharETX}
    Private RcvrCommandCommandMode() As Byte = {CharSTX, CommandPoll, CommandCommandDataMode, ModeCommand, CharETX}
    Private RcvrCommandDataMode() As Byte = {CharSTX, CommandPoll, CommandCommandDataMode, ModeData, CharETX}
    Private RcvrCommandAllOff() As Byte = {CharSTX, CommandPoll, CommandAllOffOn, ModeDisableAll, CharETX}
    Private RcvrCommandGetChannel() As Byte = {CharSTX, CommandConfigure, ModeGetConfiguration, CharETX}
    Private RcvrCommandGetVersion() As Byte = {CharSTX, CommandVersion, ModeGetVersion, CharETX}
    ''' <summary>
    ''' Byte 2 is a slot that EnablePollMode, DisablePollMode and EndPolling overwrite before each
    ''' write, so these arrays keep whatever mode letter was last sent.
    ''' </summary>
    Private StartNewPollModeCommand() As Byte = {CharSTX, CommandPoll, 0, ModeAllow, CharETX}
    Private EndNewPollModeCommand() As Byte = {CharSTX, CommandPoll, 0, ModeDeny, CharETX}
    ''' <summary>
    ''' Bytes 3 to 5 hold the three ASCII digits of the channel and are rewritten by the Channel
    ''' setter.
    ''' </summary>
    Private SetChannelCommand() As Byte = {CharSTX, CommandConfigure, ModeSetConfiguration, 0, 0, 0, CharETX}

#End Region

    ''' <summary>
    ''' Any nonzero status makes the constructor return early: the fields keep their defaults, no
    ''' events are created and the device is not opened. Fields are stored and Open is called only
    ''' after every step succeeds.
    ''' </summary>
    Public Sub New(ByVal myPoll As Poll, ByVal Index As Integer)
        Dim hDevice As Integer
        Dim EEData As FTDIAccess.FT_PROGRAM_DATA
        Dim sDescription As String
        Dim sManufacturer As String
        Dim sManufacturerId As String
        Dim sSerialNumber As String
        Dim sDeviceString As String

        ' Each string is sized to 64 characters before being passed as an output buffer. The
        ' stored description and serial can therefore carry padding, which Type tolerates by
        ' searching with IndexOf.
        sManufacturer = Space(64)
        sManufacturerId = Space(64)
        sDescription = Space(64)
        sSerialNumber = Space(64)
        EEData.Signature1 = 0
        EEData.Signature2 = -1
        EEData.Version = 2

        _Poll = myPoll

        'Get the description of the device at this index
        sDeviceString = Space(64)
        FTDIAccess.FT_Status = FTDIAccess.FT_GetDeviceString(Index, sDeviceString, &H40000002)
        If FTDIAccess.FT_Status <> 0 Then
            Exit Sub
        End If

        ' Keeps only the text before the first null character of the device string.
        FTDIAccess.FT_Description = Left(sDeviceString, InStr(1, sDeviceString, vbNullChar) - 1)
        FTDIAccess.FT_Status = FTDIAccess.FT_OpenByDescription(FTDIAccess.FT_Description, 2, hDevice)
        If FTDIAccess.FT_Status <> 0 Then
            Exit Sub
        End If

        System.Threading.Thread.Sleep(100)

        'Read the EEPROM data of the device
        Try
            ' Exceptions from the EEPROM read are swallowed. The description and serial then keep
            ' their space-filled values, and the constructor goes on to close the device.
            FTDIAccess.FT_Status = FTDIAccess.FT_EE_ReadEx(hDevice, EEData, sManufacturer, sManufacturerId, sDescription, sSerialNumber)
        Catch ex As Exception
        End Try

        ' The device is closed straight after reading so that Open can reopen it by index. A
        ' failed close stops construction before any field is set.
        FTDIAccess.FT_Status = FTDIAccess.FT_Close(hDevice)
        If FTDIAccess.FT_Status <> 0 Then
            Exit Sub
        End If

        _Index = Index
        _Handle = hDevice
        _Description = sDescription
        _USBSerialNumber = sSerialNumber

        ' The events must exist before polling starts because PollThread waits on them.
        InitializeEvents()
        Me.Open()
    End Sub

    Private Sub InitializeEvents()

        _RcvEvent = DalveRix.FTDIAccess.CreateEvent(0, 0, 0, "")
        _StopEvent = DalveRix.FTDIAccess.CreateEvent(0, 0, 0, "")
        _ExitEvent = DalveRix.FTDIAccess.CreateEvent(0, 0, 0, "")
        _EventHandles(0) = _RcvEvent
        _EventHandles(1) = _StopEvent
        _EventHandles(2) = _ExitEvent

    End Sub

#Region "Properties"

    Public ReadOnly Property Version() As String
        Get
            ' For non-RF types _RFVersionDetermined never becomes True, so every read goes through
            ' Open; once the device is open, that call does nothing.
            If Not _RFVersionDetermined Then
                If Me.Open Then
                    Return _Version
                Else
                    Return "n/a"
                End If
            Else
                Return _Version
            End If

        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Index = _Index
        End Get
    End Property

    Public ReadOnly Property [Type]() As String
        Get
            ' Recomputed on every read and cached into _Type. "LR Receiver" also maps to RF, so
            ' such devices get the RF baud probe and RF frame parsing; anything unmatched falls to
            ' Open's Case Else.
            If _Description.IndexOf("IR Receiver") > -1 Then
                _Type = "IR"
            ElseIf _Description.IndexOf("RF Receiver") > -1 Then
                _Type = "RF"
            ElseIf _Description.IndexOf("LR Receiver") > -1 Then
                _Type = "RF"
            Else
                _Type = "n/a"
            End If

            Return _Type

        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Description = _Description
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return _IsOpen
        End Get
    End Property

    Public Property Channel() As String
        Get
            Dim sBuffer As String = ""

            ' Open evaluates Me.Type, so _Type is current before the IR check below.
            If Me.Open Then
                If _Type = "IR" Then
                    Return "n/a"
                End If

                If Not _IsLegacy Then Me.SetCommandMode()
                ' Reset first, so a failed write, a failed read or a reply without three digits
                ' returns "n/a" rather than a stale channel.
                _Channel = "n/a"

                If Me.Write(RcvrCommandGetChannel) Then
                    If Me.Read(sBuffer) Then
                        ' Takes the first digit that still has three characters available from its
                        ' position. For example, a reply "c042" skips 'c' at 0 and yields "042".
                        For i As Integer = 0 To sBuffer.Length - 1
                            If IsNumeric(sBuffer.Substring(i, 1)) AndAlso i + 3 <= sBuffer.Length Then
                                _Channel = sBuffer.Substring(i, 3)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            Return _Channel

        End Get

        '*************************************************************************
        '
        ' Set: Set the receiver to a particular user mode channel
        '
        Set(ByVal Value As String)
            ' Uses the cached _Type field, which is filled only once Type has been read (Open does
            ' this).
            If _Type = "IR" Then Exit Property

            'Send the set channel command to the receiver

            If IsNumeric(Value) AndAlso (Val(Value) > 0 And Val(Value) < 83) Then
                ' Digits are right-aligned into bytes 3 to 5 behind '0' fillers: "7" becomes "007"
                ' and "42" becomes "042". Values outside 1 to 82 fail the check above and are
                ' ignored without any write.
                Dim sVal() As Byte = System.Text.Encoding.UTF8.GetBytes(Value)
                SetChannelCommand(3) = 48
                SetChannelCommand(4) = 48
                SetChannelCommand(5) = 48
                Select Case sVal.Length
                    Case 1
                        SetChannelCommand(5) = sVal(0)
                    Case 2
                        SetChannelCommand(5) = sVal(1)
                        SetChannelCommand(4) = sVal(0)
                    Case 3
                        SetChannelCommand(5) = sVal(2)
                        SetChannelCommand(4) = sVal(1)
                        SetChannelCommand(3) = sVal(0)
                End Select

                ' Newer receivers take set commands only in command mode, so the mode is switched
                ' first; legacy receivers skip this.
                If Not _IsLegacy Then Me.SetCommandMode()
                If Me.Write(SetChannelCommand) Then
                    ' Updated only after a successful write, and no reply is read, so the cached
                    ' channel reflects what was sent.
                    _Channel = Chr(SetChannelCommand(3)) & Chr(SetChannelCommand(4)) & Chr(SetChannelCommand(5))
                End If

            End If

        End Set

    End Property

    Public ReadOnly Property ReceiverId()
        Get
            ' Returns "n/a" only when Open fails. Otherwise it returns the id taken from the user
            ' area, which stays "" if that text was shorter than six characters.
            If Me.Open Then
                ReceiverId = _ReceiverId
            Else
                ReceiverId = "n/a"
            End If

        End Get
    End Property

    Public ReadOnly Property USBSerialNumber()
        Get
            Return _USBSerialNumber
        End Get
    End Property

#End Region

#Region "Public Command Methods"
    '*************************************************************************
    '
    'Open a device by creating new instances of the dalveRix drivers and build their
    'data collections.

    Private Function Open() As Boolean
        ' Does nothing and returns True when the device is already open, which is why every caller
        ' can invoke it freely. The first call opens by index, resets the device, sets 8 data bits
        ' with 200 ms read and 500 ms write timeouts, reads the receiver id and sets the baud rate
        ' for the type.
        If Not _IsOpen Then

            Dim sTmpBuffer As String = "n/a"

            FTDIAccess.FT_Status = FTDIAccess.FT_OpenByIndex(_Index, _Handle)
            If FTDIAccess.FT_Status <> 0 Then
                MsgBox("Failed to open device.")
                Open = False
                Exit Function
            Else
                ' Set before any Write or Read below, because both call Open again. With the flag
                ' set, that nested call returns True at once instead of recursing.
                _IsOpen = True
            End If

            FTDIAccess.FT_Status = FTDIAccess.FT_ResetDevice(_Handle)
            System.Threading.Thread.Sleep(10)

            If FTDIAccess.FT_Status = 0 Then
                FTDIAccess.FT_Status = FTDIAccess.FT_SetDataCharacteristics(_Handle, 8, 0, 0)
                FTDIAccess.FT_Status = FTDIAccess.FT_SetTimeouts(_Handle, 200, 500)
            Else
                Me.Close()
                Return False
            End If

            Dim stmp As String = ""
            Dim istart As Integer

            ' User-area text of six characters or fewer than six leaves _ReceiverId unchanged;
            ' only the first six characters are kept.
            If ReadUserArea(stmp) AndAlso stmp.Length > 5 Then
                _ReceiverId = stmp.Substring(0, 6)
            End If

            sTmpBuffer = "n/a"
            ' Evaluating Me.Type here also fills _Type, which other members read directly.
            Select Case Me.Type

                'RF Receiver Revision Determination
                Case "RF"
                    If Not _RFVersionDetermined Then
                        Try
                            'First try talking to new receiver
                            FTDIAccess.FT_Status = FTDIAccess.FT_SetBaudRate(_Handle, 100000)
                            ' Probe at 100000 baud first. If the write succeeds but no reply
                            ' arrives within the read timeout, retry at 57600 and mark the
                            ' receiver legacy. If this first write fails, neither branch runs:
                            ' _Version stays "n/a" and the receiver is treated as non-legacy.
                            System.Threading.Thread.Sleep(50)
                            If Write(RcvrCommandGetVersion) Then
                                'If we got a positive acknolwdgement from the receiver, then
                                'the baud rate is correct, so query the version
                                If Not Read(sTmpBuffer) Then
                                    'One more try, just for the 1.0 receiver
                                    FTDIAccess.FT_Status = FTDIAccess.FT_SetBaudRate(_Handle, 57600)
                                    System.Threading.Thread.Sleep(50)
                                    If Write(RcvrCommandGetVersion) Then
                                        If Read(sTmpBuffer) Then
                                            ' The version is the character after the first "v" and
                                            ' the one following it; "…v12…" gives "1.2".
                                            istart = sTmpBuffer.IndexOf("v")
                                            If istart > -1 AndAlso istart + 2 < sTmpBuffer.Length Then
                                                _Version = sTmpBuffer.Substring(istart + 1, 1) & "." & sTmpBuffer.Substring(istart + 2, 1)
                                            Else
                                                _Version = "n/a"
                                            End If
                                            ' Marked legacy even when the version cannot be
                                            ' parsed, since the receiver answered at 57600.
                                            _IsLegacy = True
                                        End If
                                    End If
                                Else
                                    ' One character after "z" is skipped; a reply containing
                                    ' "z?21" gives "2.1".
                                    istart = sTmpBuffer.IndexOf("z")
                                    If istart > -1 AndAlso istart + 3 < sTmpBuffer.Length Then
                                        _Version = sTmpBuffer.Substring(istart + 2, 1) & "." & sTmpBuffer.Substring(istart + 3, 1)
                                    Else
                                        _Version = "n/a"
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            _Version = "n/a"
                        End Try

                        ' Set even after an exception or a silent receiver, so the probe runs once
                        ' per instance.
                        _RFVersionDetermined = True
                    Else
                        If Not _IsLegacy Then
                            FTDIAccess.FT_Status = FTDIAccess.FT_SetBaudRate(_Handle, 100000)
                        Else
                            FTDIAccess.FT_Status = FTDIAccess.FT_SetBaudRate(_Handle, 57600)
                        End If
                    End If

                    'IR Receiver
                Case "IR"
                    ' IR receivers always run at 19200 baud with the legacy protocol.
                    FTDIAccess.FT_Status = FTDIAccess.FT_SetBaudRate(_Handle, 19200)
                    _IsLegacy = True
                    _Version = "n/a"
                Case Else
                    _Version = "n/a"
            End Select

        End If

        Return True

    End Function

    '*************************************************************************
    '
    'Send the command ('c0') to allow the receiver to respond to set commands
    '
    Private Function SetCommandMode() As Boolean
        ' When already in command mode, nothing is sent and the function returns its default,
        ' False; callers here ignore the result. A failed write leaves the flag False, so the next
        ' call tries again.
        If Not _InCommandMode Then
            If Write(RcvrCommandCommandMode) Then
                _InCommandMode = True
                SetCommandMode = True
            Else
                _InCommandMode = False
                SetCommandMode = False
            End If
        End If
    End Function

    Private Function SetDataMode() As Boolean
        ' Mirrors SetCommandMode: a frame is sent only when the flag says command mode, and a
        ' failed write leaves the flag True.
        If _InCommandMode Then
            If Write(RcvrCommandDataMode) Then
                _InCommandMode = False
                SetDataMode = True
            Else
                SetDataMode = False
            End If
        End If

    End Function

#End Region

#Region "Command I/O Methods"
    '*************************************************************************
    '
    ' Writes a command to the device
    '
    Private Function Write(ByRef Command() As Byte) As Boolean

        ' Both device buffers are purged first so that leftover bytes are not read as the reply to
        ' this command. The first element is passed by reference with the array length, so the
        ' whole frame goes out. The result is True only on zero status with at least one byte
        ' written; otherwise it is the default, False.
        Dim lBytesWritten As Integer

        If Me.Open() Then
            FTDIAccess.FT_Purge(_Handle, 1)
            FTDIAccess.FT_Purge(_Handle, 2)
            FTDIAccess.FT_Status = FTDIAccess.FT_Write_Bytes(_Handle, Command(0), Command.Length, lBytesWritten)

            If FTDIAccess.FT_Status = 0 And lBytesWritten > 0 Then
                Return True
            End If
        Else
            Return (False)
        End If

    End Function

    '*************************************************************************
    '
    ' Reads data from the device
    '
    Private Function Read(ByRef StringBuffer As String) As Boolean

        ' ReDim 256 gives a 257-byte buffer, and one call returns whatever arrives within the 200
        ' ms read timeout, decoded as UTF-8. A nonzero status returns False without touching
        ' StringBuffer, so the caller keeps its prior value, as with "n/a" in Open.
        Dim DataBuffer(-1) As Byte
        Dim BytesReturned As Integer

        'do this for the sake of being able to test if the device is open
        If Me.Open() Then
            ReDim DataBuffer(256)
            FTDIAccess.FT_Status = FTDIAccess.FT_Read_Bytes(_Handle, DataBuffer(0), DataBuffer.Length, BytesReturned)
            If FTDIAccess.FT_Status = 0 Then
                If BytesReturned > 0 Then
                    StringBuffer = System.Text.Encoding.UTF8.GetString(DataBuffer, 0, BytesReturned)
                    Return True
                Else
                    StringBuffer = ""
                    Return False
                End If
            End If
        Else
            StringBuffer = ""
            Return False
        End If

    End Function

    Private Function ReadUserArea(ByRef StringBuffer As String) As Boolean
        Dim iBytesRead As Integer
        Dim str As String = Space(25)

        ' Reads up to 25 bytes of the EEPROM user area, then removes null characters and trims the
        ' result. Zero status counts as success even when the text is empty.
        FTDIAccess.FT_Status = FTDIAccess.FT_EE_UARead(_Handle, str, 25, iBytesRead)
        If FTDIAccess.FT_Status = 0 Then
            StringBuffer = Trim(str.Replace(vbNullChar, ""))
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Reading methods"

    '**********************************************
    'Close the FTDI i/o with the device
    Public Function Close() As Boolean

        ' A live poll thread is aborted before the handle is closed. If FT_Close fails, the result
        ' is False and _IsOpen stays True. _InCommandMode, _IsLegacy and _RFVersionDetermined are
        ' kept, so a later Open reuses them.
        If Not _PollThread Is Nothing Then
            If _PollThread.IsAlive Then
                _PollThread.Abort()
            End If
        End If

        If _IsOpen Then
            FTDIAccess.FT_Status = FTDIAccess.FT_Close(_Handle)
            If FTDIAccess.FT_Status <> 0 Then
                Return (False)
            Else
                _IsOpen = False
            End If
        End If

        Return (True)

    End Function

    Private Sub DisablePollMode(ByVal Mode As Byte)
        ' Writes the mode letter into the shared frame; for example, CommandKeyData gives STX 'p'
        ' 'k' '0' ETX. The write result is ignored.
        EndNewPollModeCommand(2) = Mode
        Write(EndNewPollModeCommand)
    End Sub

    Private Sub EnablePollMode(ByVal Mode As Byte)
        ' Same pattern with '1'; for example, CommandAlphaData sends STX 'p' 'a' '1' ETX.
        StartNewPollModeCommand(2) = Mode
        Write(StartNewPollModeCommand)
    End Sub

    ''' <summary>
    ''' The order is: command mode, an optional all-off, one enable frame per mode flagged in Poll,
    ''' then data mode. It returns False only when there is no Poll, after the command-mode frame
    ''' (and all-off) have already gone out, which leaves the receiver in command mode.
    ''' </summary>
    Private Function StartReceiving(ByVal reset As Boolean)

        SetCommandMode()

        If reset Then Write(RcvrCommandAllOff)

        If _Poll Is Nothing Then Return False

        ' Each flag is read through Poll's indexer and checked on its own, so several modes can be
        ' enabled together.
        If _Poll(Poll.ReceiverModes.KeyData) Then EnablePollMode(CommandKeyData)
        If _Poll(Poll.ReceiverModes.UserData) Then EnablePollMode(CommandUserData)
        If _Poll(Poll.ReceiverModes.AlphaData) Then EnablePollMode(CommandAlphaData)
        If _Poll(Poll.ReceiverModes.MultiDigitData) Then EnablePollMode(CommandMultiDigit)
        If _Poll(Poll.ReceiverModes.QuestionData) Then EnablePollMode(CommandQuestionData)
        If _Poll(Poll.ReceiverModes.PresenterData) Then EnablePollMode(CommandPresentation)
        If _Poll(Poll.ReceiverModes.MultiDigitTestData) Then EnablePollMode(CommandMultiDigitTestData)
        If _Poll(Poll.ReceiverModes.SingleDigitTestData) Then EnablePollMode(CommandSingleDigitTestData)
        If _Poll(Poll.ReceiverModes.SpecialUserData) Then EnablePollMode(CommandSpecialUserDataAck)
        If _Poll(Poll.ReceiverModes.StreamData) Then EnablePollMode(CommandStreamData)

        SetDataMode()

        Return True

    End Function

    Public Function StartPolling() As Boolean

        ' Drops any partial frame left from the previous session.
        _PollBuffer = ""
        If _IsLegacy Then
            Write(RcvrCommandStartPoll)
        Else
            StartReceiving(True)
        End If
        ' Purged after the configuration frames so that their acknowledgements are not parsed by
        ' the poll thread.
        FTDIAccess.FT_Purge(_Handle, 2)
        FTDIAccess.FT_Purge(_Handle, 1)
        ' Set before the thread starts because PollThread's loop condition reads it.
        _PollingOpen = True
        StartPollThread()
        Return True

    End Function

    Public Function StartCorrectPolling(ByVal sAnswers As String) As Boolean

        Dim sPollCommand(19) As Byte
        Dim i As Integer

        _PollBuffer = ""
        If _IsLegacy Then
            sPollCommand(0) = CharSTX
            sPollCommand(1) = CommandPoll
            sPollCommand(2) = ModeStartCorrectPoll
            ' The count byte is '0' plus the number of answers. For "ABC" this is '3', giving STX
            ' 'p' '2' '3' 'A' 'B' 'C' ETX, 8 bytes.
            sPollCommand(3) = Asc("0"c) + sAnswers.Length
            ' The array holds 20 bytes, so up to 15 answers fit in this frame and 14 in the newer
            ' one; longer strings index past the array.
            For i = 4 To sAnswers.Length + 3
                sPollCommand(i) = Asc(sAnswers.Chars(i - 4))
            Next
            sPollCommand(sAnswers.Length + 4) = CharETX
            ' Cut just after ETX, as in the branch below.
            ReDim Preserve sPollCommand(sAnswers.Length + 4)
            Write(sPollCommand)
        Else
            ' All-off clears earlier modes first. StartReceiving(False) then re-enables the
            ' configured modes without another all-off after the correct-poll frame.
            Write(RcvrCommandAllOff)
            sPollCommand(0) = CharSTX
            sPollCommand(1) = CommandPoll
            sPollCommand(2) = CommandCorrectPollData
            sPollCommand(3) = ModeAllowUserData
            ' The frame is STX 'p' 'd' '1', the count, the answers, then ETX; "AB" gives 7 bytes.
            sPollCommand(4) = Asc("0"c) + sAnswers.Length
            For i = 5 To sAnswers.Length + 4
                sPollCommand(i) = Asc(sAnswers.Chars(i - 5))
            Next
            sPollCommand(sAnswers.Length + 5) = CharETX
            ReDim Preserve sPollCommand(sAnswers.Length + 5)
            Write(sPollCommand)
            StartReceiving(False)
        End If
        FTDIAccess.FT_Purge(_Handle, 2)
        FTDIAccess.FT_Purge(_Handle, 1)
        _PollingOpen = True
        StartPollThread()
        Return True

    End Function

    ''' <summary>
    ''' A thread still running from the last start, with no EndPolling between, serves this
    ''' poll, so a second one is not started.
    ''' </summary>
    Private Sub StartPollThread()
        If _PollThread Is Nothing OrElse Not _PollThread.IsAlive Then
            _PollThread = New System.Threading.Thread(AddressOf PollThread)
            _PollThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Each pass re-arms notification on the receive event, blocks until the receive or stop event
    ''' is signaled, then reads whatever is available, whichever event woke it. The loop ends on the
    ''' pass after EndPolling clears _PollingOpen and signals stop.
    ''' </summary>
    Private Sub PollThread()

        Dim lStatus As Integer
        Dim sData As String
        Dim aData() As String
        Dim i As Integer

        Do While _PollingOpen
            lStatus = FTDIAccess.FT_SetEventNotification(_Handle, 1, _EventHandles(0))
            ' A count of 2 starting at element 0 covers the receive and stop events. False lets
            ' either one end the wait, and -1 waits with no time limit.
            lStatus = FTDIAccess.WaitForMultipleObjects(2, _EventHandles(0), False, -1)
            'are we getting RF data or IR data?
            sData = ""

            If Me.Read(sData) Then
                If _Type = "RF" Then
                    ' The input is split on ETX after prepending the buffered partial frame. When
                    ' data ends with ETX, the last piece is empty and the buffer clears. Only a
                    ' non-matching last piece is kept; non-matching earlier pieces are dropped.
                    aData = Split(_PollBuffer & sData, Chr(CharETX))
                    _PollBuffer = ""
                    For i = 0 To aData.Length - 1
                        If Not _IsLegacy Then
                            'Check to be sure the response is of the right type (length =
                            'ACK + ETX + 1 char + 6 character id + ctrl char)
                            If aData(i).Length = 10 AndAlso aData(i).Substring(1, 1) = "k" Then
                                ' A newer frame is 10 characters with 'k' at index 1. Characters 3
                                ' to 8 go out as the six-character field and character 9 as the
                                ' one-character field, together with the receiver id.
                                _Poll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Response, New HIDResponseEventArgs(_ReceiverId, aData(i).Substring(3, 6), aData(i).Substring(9, 1), ""))
                            Else
                                If i = aData.Length - 1 Then _PollBuffer = aData(i)
                            End If
                        Else
                            ' A legacy RF frame is 9 characters with 'd' at index 1; characters 2
                            ' to 7 and character 8 are passed on.
                            If aData(i).Length = 9 AndAlso aData(i).Substring(1, 1) = "d" Then
                                _Poll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Response, New HIDResponseEventArgs(_ReceiverId, aData(i).Substring(2, 6), aData(i).Substring(8, 1), ""))
                            Else
                                If i = aData.Length - 1 Then _PollBuffer = aData(i)
                            End If
                        End If
                    Next
                Else
                    ' IR text has "!" removed and is split on CR LF. A 7-character line such as
                    ' "AB12CD5" yields "AB12CD" and "5".
                    aData = Split((_PollBuffer & sData.Replace("!", "")), vbCrLf)
                    _PollBuffer = ""
                    For i = 0 To aData.Length - 1
                        If aData(i).Length = 7 Then
                            _Poll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Response, New HIDResponseEventArgs(_ReceiverId, aData(i).Substring(0, 6), aData(i).Substring(6, 1), ""))
                        Else
                            If i = aData.Length - 1 Then _PollBuffer = aData(i)
                        End If
                    Next
                End If
            End If

        Loop

    End Sub

    Public Function EndPolling() As Boolean

        ' Cleared before the stop event is signaled, so the woken thread sees False and leaves its
        ' loop after the current pass.
        _PollingOpen = False

        'set polling flag to false, set stop event, and signal receive thread

        FTDIAccess.SetEvent(_EventHandles(1))
        System.Threading.Thread.Sleep(100)
        ' The poll thread ends within its last read; the device is not written meanwhile.
        If _PollThread IsNot Nothing Then _PollThread.Join()

        'send the stop command to stop polling from the RC (if applicable)
        If _IsLegacy Then
            Write(RcvrCommandEndPoll)
        Else
            ' Newer receivers get command mode, all-off, then a deny for key data. _InCommandMode
            ' stays True, so the next StartReceiving sends no command-mode frame.
            SetCommandMode()
            Write(RcvrCommandAllOff)
            EndNewPollModeCommand(2) = CommandKeyData
            Write(EndNewPollModeCommand)
        End If

        ' Purges the acknowledgements of the stop commands so that a later session starts with
        ' empty buffers.
        FTDIAccess.FT_Purge(_Handle, 2)
        FTDIAccess.FT_Purge(_Handle, 1)
        Return True

    End Function

#End Region

End Class
