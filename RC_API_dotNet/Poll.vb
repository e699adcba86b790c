' Connects to two kinds of response receivers, FTDI devices enumerated through FTDIAccess and HID
' devices managed by HIDDevices, and presents them as a single indexed set of receivers behind a
' license-checked singleton. Receivers push responses into a semaphore-guarded queue via
' AddResponseEvent. A 1 ms timer drains that queue and raises Response, Feedback or UserData on
' the caller's SynchronizingObject thread. StartPoll variants translate a polling mode into
' ReceiverModes flag bits plus one AdvancedReceiverModes code and push them to every receiver.
' EndPoll keeps the user-data and feedback bits alive between polls. Shutdown releases everything
' and clears the singleton.
Imports DalveRix
Imports System.Threading
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text
Imports System.Timers
Imports RC_API_dotNet.FTDIAccess
Public Class Poll
	''' <summary>
	''' Holds the only instance handed out by GetInstance. Shutdown sets it back to Nothing so the
	''' next GetInstance builds a fresh Poll.
	''' </summary>
	Private Shared _thisInstance As Poll

	#Region "Private Variables and Properties"
	'Private Variables
	Private WithEvents oHIDDevices As HIDDevices
	''' <summary>
	''' A semaphore with one slot acts as a mutex around oEventQueue, because receivers enqueue from
	''' their own threads while the timer thread dequeues.
	''' </summary>
	Private oQueueLock As New System.Threading.Semaphore(1, 1)
	Private oEventQueue As New Queue(Of HIDResponseEvent)
	Private WithEvents oTimer As New System.Timers.Timer 

	Private bFTDISupport As Boolean = True
	Private _Receivers As New List(Of FTDIReceiver)
	Private _ReceiversDetected As Integer = 0
	Private _Initialized As Boolean = False
	Private _PollOpen As Boolean = False
	Private _InvalidNotification As Boolean = False
	Private _AnswerChoices As Integer = 0
	Private _UserDataPolling As Boolean = False
	Private _FeedbackPolling As Boolean = False
	''' <summary>
	''' A bit set of ReceiverModes. Friend so receivers in this assembly can read the current mode.
	''' </summary>
	Friend _ReceiveMode As ReceiverModes = ReceiverModes.Disabled
	Friend _AdvancedReceiverMode As AdvancedReceiverModes = AdvancedReceiverModes.None
	Private _NoDuplicates As Boolean = False
    ''' <summary>
    ''' Digits in answer-choice order. InternalStartPolling takes the first _AnswerChoices
    ''' characters of it as the valid keys.
    ''' </summary>
    Private kValid As String = "1234567890"
    Public ReadOnly Proper
	#End Region


	#Region "Poll API Declarations"

	#Region "Events and Structures"
	Public Event Response As ResponseEventHandler
	Public Event Feedback As FeedbackEventHandler
    Public Event UserData As UserDataEventHandler

    ''' <summary>
    ''' Sums the character codes of NewValue, puts that decimal sum in front of NewValue, and takes
    ''' the MD5 of the UTF-8 bytes. It writes the 16 hash bytes as 32 uppercase hex digits, then
    ''' moves the last digit to the front. GetInstance compares the license key against this string.
    ''' </summary>
    Private Shared Function GenKey(NewValue As String) As String
        Dim md5Hasher As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

        Dim tmpStr As Integer = 0
        For i As Integer = 0 To NewValue.Length - 1
            tmpStr = tmpStr + Asc(NewValue.Substring(i, 1))
        Next

        Dim hashy = md5Hasher.ComputeHash(ASCIIEncoding.UTF8.GetBytes(tmpStr.ToString() & NewValue))

        Dim strBuilder As StringBuilder = New StringBuilder(32)
        For i As Integer = 0 To hashy.Length - 1
            strBuilder.AppendFormat("{0,2:X2}", hashy(i))
        Next

        Return strBuilder.ToString().Substring(strBuilder.ToString().Length - 1, 1) & strBuilder.ToString().Substring(0, strBuilder.ToString().Length - 1)
    End Function

    ''' <summary>
    ''' InitializeHID must run before Initialize, because Initialize adds oHIDDevices.ReceiverCount
    ''' to the detected count. With a null SyncObject, Elapsed and therefore every public event run
    ''' on a thread-pool thread.
    ''' </summary>
    Public Sub New(CompanyName As String, LicenseKey As String, Optional ByVal SyncObject As ISynchronizeInvoke = Nothing)
        InitializeHID()
        Initialize()
        oTimer.SynchronizingObject = SyncObject
        oTimer.Interval = 1
        oTimer.Start()
    End Sub

    ''' <summary>
    ''' A matching key returns the existing instance if there is one, and SyncObject is then
    ''' ignored. A mismatched key throws even when an instance already exists.
    ''' </summary>
    Public Shared Function GetInstance(CompanyName As String, LicenseKey As String, Optional ByVal SyncObject As ISynchronizeInvoke = Nothing) As Poll

        If LicenseKey = GenKey(CompanyName) Then
            If _thisInstance Is Nothing Then
                _thisInstance = New Poll(CompanyName, LicenseKey, SyncObject)
            End If

            Return _thisInstance
        Else
            Throw New System.Exception("Please enter a valid license.")
        End If

    End Function

	''' <summary>
	''' Rebuilds the FTDI list from scratch. A nonzero status from the device count is treated as
	''' zero devices. Any exception turns off bFTDISupport but still marks the object initialized,
	''' so HID receivers keep working.
	''' </summary>
	Private Function Initialize() As Boolean
		Try
			If _Receivers Is Nothing Then
				_Receivers = New List(Of FTDIReceiver)
			End If
			_Receivers.Clear()
			FT_Status = FTDIAccess.FT_GetNumberOfDevices(_ReceiversDetected, vbNullChar, Integer.MinValue)
			If FT_Status <> 0 Then
				_ReceiversDetected = 0
			End If
			If _ReceiversDetected > 0 Then
				' Each FTDIReceiver gets this Poll and its device index, 0 to count - 1.
				For x As Integer = 0 To _ReceiversDetected - 1
					Dim oReceiver As FTDIReceiver = New FTDIReceiver(Me, x)
					_Receivers.Add(oReceiver)
				Next
			End If
			' _ReceiversDetected ends up as FTDI count plus HID count.
			_ReceiversDetected += oHIDDevices.ReceiverCount
		Catch ex As System.Exception
			bFTDISupport = False
		End Try
		_Initialized = True
	End Function

	''' <summary>
	''' Only creates and initializes HIDDevices once. Later calls do nothing while oHIDDevices
	''' exists.
	''' </summary>
	Private Sub InitializeHID()
		If oHIDDevices Is Nothing Then
			oHIDDevices = New HIDDevices(Me)
			oHIDDevices.Initialize()
			oHIDDevices.ReceiveMode = ReceiverModes.KeyData
		End If
	End Sub

	''' <summary>
	''' After this call _Receivers is Nothing, so this instance must not be used again.
	''' ReceiverCount, StartPoll and the indexed properties all dereference it.
	''' </summary>
	Public Sub Shutdown()
		If _Receivers.Count > 0 Then
			' An open poll is only ended here when FTDI receivers exist.
			If _PollOpen Then
				EndPoll()
			End If
			For x As Integer = 0 To _Receivers.Count - 1
				Dim oReceiver = _Receivers(x)
				If oReceiver.IsOpen Then
					oReceiver.Close()
				End If
				oReceiver = Nothing
			Next
		End If
		_Receivers.Clear()
		_Receivers = Nothing
		For x As Integer = 0 To oHIDDevices.ReceiverCount - 1
			Dim oReceiver As HIDReceiver = oHIDDevices(x)
			oReceiver.Close()
		Next
		' The timer is released, and the next GetInstance makes a new Poll.
		oTimer.Dispose()
		If _thisInstance Is Me Then _thisInstance = Nothing
	End Sub

	Private Sub oTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles oTimer.Elapsed
		' Stopping the timer stops a 1 ms tick from starting a second ProcessQueue while handlers
		' are still running. It starts again even when a handler throws.
		oTimer.Stop()
		Try
			ProcessQueue()
		Finally
			oTimer.Start()
		End Try
	End Sub

	''' <summary>
	''' Called from receiver threads. Events are only delivered later, when the timer next runs
	''' ProcessQueue.
	''' </summary>
	Friend Sub AddResponseEvent(ByVal eType As HIDResponseEvent.eResponseEventType, ByVal oData As HIDResponseEventArgs)
		oQueueLock.WaitOne()
		Dim oEvent As New HIDResponseEvent
		oEvent.Type = eType
		oEvent.Data = oData
		oEventQueue.Enqueue(oEvent)
		oQueueLock.Release()
	End Sub

	Friend Sub ProcessQueue()
		' Count is read without the lock as a cheap loop test and re-checked once the lock is
		' held.
		Do While oEventQueue.Count > 0
			oQueueLock.WaitOne()
			' A tick that overlapped this one may have taken the last event meanwhile.
			If oEventQueue.Count = 0 Then oQueueLock.Release() : Exit Do
			Dim oEvent As HIDResponseEvent = oEventQueue.Dequeue()
			' The lock is released before raising events. A handler can then call
			' SimulateResponse, which takes the same non-reentrant semaphore, without blocking
			' forever.
			oQueueLock.Release()
            Select Case oEvent.Type
                Case HIDResponseEvent.eResponseEventType.Response
                    RaiseEvent Response(oEvent.Data.SerialNumber, oEvent.Data.DeviceId, oEvent.Data.Response)
                Case HIDResponseEvent.eResponseEventType.Feedback
                    RaiseEvent Feedback(oEvent.Data.SerialNumber, oEvent.Data.DeviceId, oEvent.Data.Response)
                Case HIDResponseEvent.eResponseEventType.StudentID
                    RaiseEvent UserData(oEvent.Data.SerialNumber, oEvent.Data.DeviceId, "", "", oEvent.Data.Response)
                Case HIDResponseEvent.eResponseEventType.UserData
                    ' The response holds tab-separated first name, last name and user info, so
                    ' "Ann", tab, "Lee", tab, "42" raises UserData(…, "Ann", "Lee", "42"). Fewer
                    ' than three fields makes aFields(2) throw.
                    Dim aFields = Split(oEvent.Data.Response, vbTab)
                    RaiseEvent UserData(oEvent.Data.SerialNumber, oEvent.Data.DeviceId, aFields(0), aFields(1), aFields(2))
            End Select
        Loop
	End Sub

	''' <summary>
	''' Always a single-key poll. Unlike the overload, it leaves _NoDuplicates as it was and does
	''' not set HID AllowDuplicates. With both extras on, _ReceiveMode becomes 1 + 2 + 16 = 19.
	''' </summary>
	Public Sub StartPoll()

		_ReceiveMode = ReceiverModes.KeyData
		_AdvancedReceiverMode = AdvancedReceiverModes.None
		_InvalidNotification = False


		If _UserDataPolling Then
			' Addition works as a bitwise Or here, because no base mode set by these methods
			' already contains the UserData or QuestionData bits.
			_ReceiveMode += ReceiverModes.UserData
		End If

		If _FeedbackPolling Then
			_ReceiveMode += ReceiverModes.QuestionData
		End If

		If _Receivers.Count > 0 Then
			For x As Integer = 0 To _Receivers.Count - 1
				Dim oReceiver = _Receivers(x)
				oReceiver.StartPolling()
			Next
		End If

		If oHIDDevices.ReceiverCount > 0 Then
			oHIDDevices.ReceiveMode = _ReceiveMode
			oHIDDevices.AdvancedReceiveMode = _AdvancedReceiverMode
			oHIDDevices.StartPolling()
		End If

		_PollOpen = True

	End Sub

	''' <summary>
	''' Each mode picks one base ReceiverModes bit and one AdvancedReceiverModes code. Any
	''' PollingModes value without a Case lands in Case Else and throws before any receiver is
	''' touched.
	''' </summary>
	Public Sub StartPoll(ByVal iPollMode As PollingModes)
		_ReceiveMode = ReceiverModes.Disabled
		_AdvancedReceiverMode = AdvancedReceiverModes.None
		_NoDuplicates = False
		_InvalidNotification = False
		Select Case iPollMode
			Case PollingModes.SingleResponse
				_ReceiveMode = ReceiverModes.KeyData
				_AdvancedReceiverMode = AdvancedReceiverModes.None
			Case PollingModes.SingleResponse_Alpha
				_ReceiveMode = ReceiverModes.KeyData
				_AdvancedReceiverMode = AdvancedReceiverModes.SingleAlpha
			Case PollingModes.SingleResponse_Numeric
				_ReceiveMode = ReceiverModes.KeyData
				_AdvancedReceiverMode = AdvancedReceiverModes.SingleNumeric
			Case PollingModes.MultiResponse
				_ReceiveMode = ReceiverModes.MultiDigitData
				_AdvancedReceiverMode = AdvancedReceiverModes.None
			Case PollingModes.MultiResponse_Alpha
				_ReceiveMode = ReceiverModes.MultiDigitTestData
				_AdvancedReceiverMode = AdvancedReceiverModes.MultRespAlpha
			Case PollingModes.MultiResponse_Numeric
				_ReceiveMode = ReceiverModes.MultiDigitTestData
				_AdvancedReceiverMode = AdvancedReceiverModes.MultRespNumeric
			Case PollingModes.MultiResponse_NoDuplicates_Numeric
				_ReceiveMode = ReceiverModes.MultiDigitData
				_AdvancedReceiverMode = AdvancedReceiverModes.MultRespNumeric
				_NoDuplicates = True
			Case PollingModes.MultiResponse_NoDuplicates
				_ReceiveMode = ReceiverModes.MultiDigitData
				_AdvancedReceiverMode = AdvancedReceiverModes.None
				_NoDuplicates = True
			Case PollingModes.MultiResponse_NoDuplicates_Alpha
				_ReceiveMode = ReceiverModes.MultiDigitData
				_AdvancedReceiverMode = AdvancedReceiverModes.MultRespAlpha
				_NoDuplicates = True
			Case PollingModes.MultiResponse_NoDuplicates_Numeric
				_ReceiveMode = ReceiverModes.MultiDigitData
				_AdvancedReceiverMode = AdvancedReceiverModes.MultRespNumeric
				_NoDuplicates = True
			Case PollingModes.ShortAnswer
				_ReceiveMode = ReceiverModes.AlphaData
				_AdvancedReceiverMode = AdvancedReceiverModes.None
			Case PollingModes.Numeric
				_ReceiveMode = ReceiverModes.AlphaData
				_AdvancedReceiverMode = AdvancedReceiverModes.Numeric
			Case PollingModes.Essay
				_ReceiveMode = ReceiverModes.AlphaData
				_AdvancedReceiverMode = AdvancedReceiverModes.Essay
			Case Else
				Throw New System.Exception("Unknown Polling Mode")
		End Select
		If _UserDataPolling Then
			_ReceiveMode += ReceiverModes.UserData
		End If
		If _FeedbackPolling Then
			_ReceiveMode += ReceiverModes.QuestionData
		End If
		InternalStartPolling()
		_PollOpen = True
	End Sub

	''' <summary>
	''' AnswerChoices must be 0 to 10, or the Substring in InternalStartPolling throws. With 4
	''' choices the valid keys are "1234", or "1234?" when feedback is accepted.
	''' </summary>
	Public Sub StartPollInvalidNotification(ByVal AnswerChoices As Integer)
		_ReceiveMode = ReceiverModes.Disabled
		_AdvancedReceiverMode = AdvancedReceiverModes.None
		_NoDuplicates = False
		_ReceiveMode = ReceiverModes.KeyData
		_AdvancedReceiverMode = AdvancedReceiverModes.None
		_InvalidNotification = True
		_AnswerChoices = AnswerChoices
		If _UserDataPolling Then
			_ReceiveMode += ReceiverModes.UserData
		End If
		If _FeedbackPolling Then
			_ReceiveMode += ReceiverModes.QuestionData
		End If
		InternalStartPolling()
		_PollOpen = True
	End Sub

	''' <summary>
	''' When user data or feedback is accepted, receivers are restarted with only those bits, so
	''' they keep arriving between polls.
	''' </summary>
	Public Sub EndPoll()
		' The receivers are stopped before the mode is reduced. With both extras on, the restart
		' uses 2 + 16 = 18.
		InternalEndPolling()
		_ReceiveMode = ReceiverModes.Disabled
		_AdvancedReceiverMode = AdvancedReceiverModes.None
		_NoDuplicates = False
		If _UserDataPolling Then
			_ReceiveMode += ReceiverModes.UserData
		End If
		If _FeedbackPolling Then
			_ReceiveMode += ReceiverModes.QuestionData
		End If
		If _ReceiveMode <> ReceiverModes.Disabled Then
			InternalStartPolling()
		End If
		_PollOpen = False
	End Sub

	''' <summary>
	''' Reads the current mode fields, so callers must set them first. The valid-key string is built
	''' on every call but only used in invalid-notification polls.
	''' </summary>
	Private Sub InternalStartPolling()
		Dim sValidAnswerChoices As String = ""
        sValidAnswerChoices = kValid.Substring(0, _AnswerChoices)

        If _FeedbackPolling Then
            sValidAnswerChoices &= "?"
        End If
        If _Receivers.Count > 0 Then
			For x As Integer = 0 To _Receivers.Count - 1
				Dim oReceiver = _Receivers(x)
				If _InvalidNotification Then
					oReceiver.StartCorrectPolling(sValidAnswerChoices)
				Else
					oReceiver.StartPolling()
				End If

			Next
		End If
		If oHIDDevices.ReceiverCount > 0 Then
			oHIDDevices.ReceiveMode = _ReceiveMode
			oHIDDevices.AdvancedReceiveMode = _AdvancedReceiverMode
			' Only HID receivers get the mode, the advanced code and the duplicate setting
			' directly. FTDI receivers are only told to start.
			oHIDDevices.AllowDuplicates = Not _NoDuplicates
			If _InvalidNotification Then
				oHIDDevices.StartCorrectPolling(sValidAnswerChoices)
			Else
				oHIDDevices.StartPolling()
			End If
		End If
	End Sub

	Private Sub InternalEndPolling()
		If _Receivers.Count > 0 Then
			For x As Integer = 0 To _Receivers.Count - 1
				Dim oReceiver = _Receivers(x)
				oReceiver.EndPolling()
			Next
		End If
		If oHIDDevices.ReceiverCount > 0 Then
			oHIDDevices.EndPolling()
		End If
	End Sub

	''' <summary>
	''' Get is True only when every bit of iMode is set: with _ReceiveMode 19 and iMode 3, 19 And 3
	''' = 3 gives True. Disabled (0) always reads True. Set changes the bits without restarting any
	''' receiver.
	''' </summary>
	Default Friend Property ReceiverMode(ByVal iMode As ReceiverModes) As Boolean
		Get
			Return (_ReceiveMode And iMode) = iMode
		End Get
		Set(ByVal value As Boolean)
			If value Then
				_ReceiveMode = _ReceiveMode Or iMode
			Else
				_ReceiveMode = _ReceiveMode And Not iMode
			End If
		End Set
	End Property

	''' <summary>
	''' A change restarts all receivers at once, even with no poll open. The restart reuses the
	''' answer choices and invalid-notification setting of the last poll.
	''' </summary>
	Public Property AcceptUserData As Boolean
		Get
			Return _UserDataPolling
		End Get
		Set(ByVal value As Boolean)
			If value <> _UserDataPolling Then
				_UserDataPolling = value
				If _UserDataPolling Then
					_ReceiveMode = _ReceiveMode Or ReceiverModes.UserData
				Else
					_ReceiveMode = _ReceiveMode And Not ReceiverModes.UserData
				End If
				InternalEndPolling()
				InternalStartPolling()
			End If
		End Set
	End Property

	Public Property AcceptFeedback As Boolean
		Get
			Return _FeedbackPolling
		End Get
		Set(ByVal value As Boolean)
			If value <> _FeedbackPolling Then
				_FeedbackPolling = value
				If _FeedbackPolling Then
					_ReceiveMode = _ReceiveMode Or ReceiverModes.QuestionData
				Else
					_ReceiveMode = _ReceiveMode And Not ReceiverModes.QuestionData
				End If
				InternalEndPolling()
				InternalStartPolling()
			End If
		End Set
	End Property

	Public ReadOnly Property IsPolling As Boolean
		Get
			Return _PollOpen
		End Get
	End Property

	''' <summary>
	''' Indices start with the FTDI receivers and continue into the HID receivers. With 2 FTDI
	''' receivers, index 3 means HID receiver 1. Out-of-range indices return Nothing.
	''' </summary>
	Public Property Channel(ByVal Index As Integer) As String
		Get
			If Index < _Receivers.Count Then
				' Reading an FTDI receiver's channel ends any open poll. Reading a HID channel
				' does not.
				If _PollOpen Then
					EndPoll()
				End If
				Return _Receivers(Index).Channel
			ElseIf ((Index - _Receivers.Count) < oHIDDevices.ReceiverCount) Then
				Return oHIDDevices(Index - _Receivers.Count).Channel
			End If
			Return Nothing
		End Get
		Set(ByVal value As String)
			' Every channel change ends an open poll first, and the poll is not restarted.
			If _PollOpen Then
				EndPoll()
			End If
			If Index < _Receivers.Count Then
				_Receivers(Index).Channel = value
			ElseIf ((Index - _Receivers.Count) < oHIDDevices.ReceiverCount) Then
				oHIDDevices(Index - _Receivers.Count).Channel = value
			End If
		End Set
	End Property

	Public ReadOnly Property ReceiverID(ByVal Index As Integer) As String
		Get
			If Index < _Receivers.Count Then
                Return _Receivers(Index).ReceiverId
			ElseIf ((Index - _Receivers.Count) < oHIDDevices.ReceiverCount) Then
				Return oHIDDevices(Index - _Receivers.Count).SerialNumber
			End If
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Version(ByVal Index As Integer) As String
		Get
			If Index < _Receivers.Count Then
				Return _Receivers(Index).Version
			ElseIf ((Index - _Receivers.Count) < oHIDDevices.ReceiverCount) Then
				Return oHIDDevices(Index - _Receivers.Count).Version
			End If
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Type(ByVal Index As Integer) As String
		Get
			If Index < _Receivers.Count Then
				Return _Receivers(Index).Type
			ElseIf ((Index - _Receivers.Count) < oHIDDevices.ReceiverCount) Then
				Return oHIDDevices(Index - _Receivers.Count).Type
			End If
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Goes through the same queue as hardware responses, with "(none)" as the receiver ID, so
	''' Response is raised on the next timer tick.
	''' </summary>
	Public Sub SimulateResponse(ByVal DeviceID As String, ByVal Response As String)
		AddResponseEvent(HIDResponseEvent.eResponseEventType.Response, New HIDResponseEventArgs("(none)", DeviceID, Response, ""))
	End Sub

	Public ReadOnly Property ReceiverCount As Integer
		Get
			Return _Receivers.Count + oHIDDevices.ReceiverCount
		End Get
	End Property

	''' <summary>
	''' Does nothing until the constructor has run Initialize. It closes open FTDI receivers,
	''' re-enumerates them, and then re-initializes the HID devices.
	''' </summary>
	Public Sub Refresh()
		If _Initialized Then
			If _Receivers.Count > 0 Then
				If _PollOpen Then
					EndPoll()
				End If
				For x As Integer = 0 To _Receivers.Count - 1
					Dim oReceiver = _Receivers(x)
					If oReceiver.IsOpen Then
						oReceiver.Close()
					End If
					oReceiver = Nothing
				Next
			End If
			Initialize()
			oHIDDevices.Initialize()
		End If
	End Sub
	#End Region

	#Region "Events and Delegates"
	Public Delegate Sub ResponseEventHandler(ByVal ReceiverId As String, ByVal DeviceId As String, ByVal Response As String)
	Public Delegate Sub FeedbackEventHandler(ByVal ReceiverID As String, ByVal DeviceID As String, ByVal Feedback As String)
    Public Delegate Sub UserDataEventHandler(ByVal ReceiverID As String, ByVal DeviceID As String, ByVal FName As String, ByVal LName As String, ByVal UserInfo As String)

	#End Region
	#Region "Enumerations"
	''' <summary>
	''' The names show a bit pattern: 16 marks multi-response, adding 8 forbids duplicates, and
	''' adding 1 or 2 restricts input to numeric or alpha. So 25 = 16 + 8 + 1 is
	''' MultiResponse_NoDuplicates_Numeric.
	''' </summary>
	Public Enum PollingModes
		SingleResponse = 0
		SingleResponse_Numeric = 1
		SingleResponse_Alpha = 2
		SingleResponse_Zero = 3
		MultiResponse = 16
		MultiResponse_Numeric = 17
		MultiResponse_Alpha = 18
		MultiResponse_NoDuplicates = 24
		MultiResponse_NoDuplicates_Numeric = 25
		MultiResponse_NoDuplicates_Alpha = 26
		ShortAnswer = 2048
		Numeric = 2049
		Essay = 2050
	End Enum

	#End Region
	#End Region

	''' <summary>
	''' One queued notification, pairing what kind of event to raise with the receiver's data.
	''' </summary>
	Friend Class HIDResponseEvent
		Public Type As eResponseEventType
		Public Data As HIDResponseEventArgs

		Public Enum eResponseEventType As Integer
			Response = 1
			UserData = 2
			Feedback = 3
			StudentID = 4
		End Enum
	End Class

	#Region "Backdoor Enumerations for internal use"
	''' <summary>
	''' Flag values that combine with Or, and with + when the bits don't overlap, into _ReceiveMode.
	''' </summary>
	Friend Enum ReceiverModes
		Disabled = 0
		KeyData = &H1
		UserData = &H2
		AlphaData = &H4
		MultiDigitData = &H8
		QuestionData = &H10
		PresenterData = &H20
		CorrectPollData = &H40
		MultiDigitTestData = &H80
		SingleDigitTestData = &H100
		SpecialUserData = &H200
		StreamData = &H10000
	End Enum

	''' <summary>
	''' Single codes assigned one at a time. They are never combined with each other in this file.
	''' </summary>
	Friend Enum AdvancedReceiverModes
		None = &H0
		Alpha = &H61
		MultRespNumeric = &H6D
		Numeric = &H78
		Fraction = &H79
		Equation = &H85
		Essay = &H86
		MultRespAlpha = &H89
		TrueFalse = &H8C
		SingleNumeric = &H8E
		SingleAlpha = &H8F
		StudentID = &H90
	End Enum
	#End Region
End Class
