Imports DalveRix
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Timers
Imports System.Threading

''' <summary>
''' Defines Testing Polling options
''' </summary>
''' <remarks></remarks>
Public Class TestingPoll

#Region "Data"

#Region "Internal"

    ''' <summary>
    ''' Raw count from Enumerate; it includes receivers that failed to connect.
    ''' </summary>
    Private iReceiverCount As Integer = 0
    Private oReceivers As New List(Of String)

    Private WithEvents oDevices As HIDDevice
    ''' <summary>
    ''' Keyed by normalised version. A device's version reply is looked up here.
    ''' </summary>
    Private oTests As New SortedList(Of String, Test)
    ''' <summary>
    ''' Maps device ID to its test. Entries are only added or replaced, never removed.
    ''' </summary>
    Private oVersionAssignments As New SortedList(Of String, Test)

    Private iStudentMode As HIDDevice.StudentIDMode = HIDDevice.StudentIDMode.Ignore
    Private iResultsMode As HIDDevice.ResultsMode = HIDDevice.ResultsMode.NoResults

    ''' <summary>
    ''' One flag shared by all devices. It is rewritten by StartTesting, AddTest and every
    ''' StartNew wakeup.
    ''' </summary>
    Private bVersionPrompt As Boolean = False
    Private bIsTesting As Boolean = False

    Private WithEvents oTimer As New Timers.Timer

    ''' <summary>
    ''' Filled by the HID event handlers and drained by oTimer_Elapsed.
    ''' </summary>
    Private oNXTEvents As New Queue(Of NXTEvent)

#End Region

#Region "Exposed"

    ''' <summary>
    ''' Assigned straight to HIDDevice's mode types, so each member must keep its numeric value.
    ''' </summary>
    Public Enum StudentIDEntry As Integer
        Ignore = 0
        Prompt = 1
        ClearAndPrompt = 2
        PromptIfBlank = 3
    End Enum

    Public Enum ResultDisplay As Integer
        NoResults = 0
        Show = 1
        PromptToShow = 2
    End Enum

    ''' <summary>
    ''' Chosen by the DeviceWakeup handler through its ByRef Action.
    ''' </summary>
    Public Enum WakeupAction As Integer
        [Resume] = 0
        Resend = 1
        StartNew = 2
        Ineligible = 3
    End Enum

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new TestingPoll object
    ''' </summary>
    ''' <param name="CompanyName">The name of the company that purchased the deployment rights</param>
    ''' <param name="LicenseKey">The deployment license key for the company</param>
    ''' <param name="SyncObject">If this object is attached to a control, pass it here.  Most times, you will attach your "Me" form.</param>
    ''' <remarks>
    ''' If no ISynchronizeInvoke object is passed, the object will operate synchronously.  All methods and events will be able to operate on any thread.  
    ''' If a control is passed, all methods are thread safe and asynchronous on that thread.  Events will always be fired on the same thread as the 
    ''' ISynchronizeInvoke object's thread.  You should always attach a synchronization object if you will mark methods with Async attribute.
    ''' </remarks>
    Public Sub New(ByVal CompanyName As String, ByVal LicenseKey As String, Optional ByVal SyncObject As ISynchronizeInvoke = Nothing)
        ' The key must equal GenKey of the same name. A mismatch throws before the timer is
        ' configured or started.
        If LicenseKey = GenKey(CompanyName) Then
            'Start initialization process                     
            InitializeHID()
            ' With a sync object, Elapsed runs on its thread, and so does every public event
            ' raised while draining the queue. With Nothing, Elapsed runs on thread-pool
            ' threads.
            oTimer.SynchronizingObject = SyncObject
        Else
            Throw New System.Exception("Invalid License")
        End If

        ' The timer drains the queue every millisecond and keeps repeating, so HID callbacks
        ' only enqueue and all processing happens here.
        oTimer.Interval = 1R
        oTimer.Start()
    End Sub

#End Region

#Region "Public Members"

#Region "Classes"

    ''' <summary>
    ''' Represents a test
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Test

#Region "Internal"

        Friend Name As String
        Friend QuestionCount As Integer
        Friend Version As String
        Friend QuestionData() As Byte
        Friend bLocked As Boolean = False

        ''' <summary>
        ''' Indexed by answer or response count 2 through 10; the count sits in the high nibble
        ''' and the question type is added into the low nibble. Slots 0 and 1 hold &amp;HF0 for
        ''' types with no count. Example: TrueFalse is 3 + &amp;H20 = &amp;H23, and
        ''' SingleNumeric with 4 answers is 2 + &amp;H40 = &amp;H42.
        ''' </summary>
        Private Shared AnsCnt() As Integer = New Integer() {&HF0, &HF0, &H20, &H30, &H40, &H50, &H60, &H70, &H80, &H90, &HA0}

#End Region

        ''' <summary>
        ''' Creates a new Test object
        ''' </summary>
        ''' <param name="sName">The name of this test</param>
        ''' <param name="iQuestionCount">The number of questions in this test</param>
        ''' <param name="sVersion">The version of this test</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal sName As String, ByVal iQuestionCount As Integer, ByVal sVersion As String)
            Name = sName
            QuestionCount = iQuestionCount
            Version = sVersion
            ' ReDim takes an upper bound, so the array holds QuestionCount + 1 bytes. The loop
            ' leaves the last byte at zero, and the whole array is what SendTestBlock sends to
            ' the device.
            ReDim QuestionData(QuestionCount)
            For x As Integer = 0 To QuestionCount - 1    'Default all blank
                ' &HA0 is also the byte SetQuestion yields for SingleAlpha with an AnswerCount
                ' of 10 (0 + &HA0).
                QuestionData(x) = &HA0
            Next
        End Sub

        ''' <summary>
        ''' Reports if this Test object is locked and has answer data associated with it
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsLocked() As Boolean
            Get
                Return bLocked
            End Get
        End Property

        ''' <summary>
        ''' This enumerator identifies the type of question to be used in setting question types
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum QuestionType As Byte
            SingleAlpha = 0                         'Blank
            SingleZero = 1                          '0
            SingleNumeric = 2                       '1
            TrueFalse = 3                           '"T/F"
            ShortAnswer = 4                         'Blank
            Numeric = 5                             'Max length
            Essay = 6                               'Max Length
            MultiZero_Duplicates = 7                'Correct
            MultiNumeric_Duplicates = 8
            MultiZero = 9
            MultiNumeric = 10
            MultiAlpha_Duplicates = 11              'Correct
            MultiAlpha = 12                         'Blank
        End Enum

        ''' <summary>
        ''' Sets attributes for a question in this test
        ''' </summary>
        ''' <param name="Index">The question index to modify, starting with "0"</param>
        ''' <param name="oType">The question type to use</param>
        ''' <param name="AnswerCount">The AnswerCount to use (only applies to zero and numeric questions)</param>
        ''' <param name="ResponseCount">The ResponseCount to use (only applies to alpha questions)</param>
        ''' <remarks></remarks>
        Public Sub SetQuestion(ByVal Index As Integer, ByVal oType As QuestionType, ByVal AnswerCount As Integer, ByVal ResponseCount As Integer)
            If bLocked Then Throw New System.Exception("Test is locked")
            ' Accepts 0 through QuestionCount - 1; the array's last byte stays zero.
            If Index < 0 Or Index >= QuestionCount Then Throw New IndexOutOfRangeException()

            ' The range covers exactly the 13 QuestionType values.
            If oType < 0 Or oType > QuestionType.MultiAlpha Then Throw New System.Exception("Invalid Question Type")

            Select Case oType
                Case QuestionType.Numeric : QuestionData(Index) = QuestionType.Numeric + AnsCnt(0)
                Case QuestionType.Essay : QuestionData(Index) = QuestionType.Essay + AnsCnt(0)
                Case QuestionType.ShortAnswer : QuestionData(Index) = QuestionType.ShortAnswer + AnsCnt(0)
                Case QuestionType.TrueFalse : QuestionData(Index) = QuestionType.TrueFalse + AnsCnt(2)
                Case Else
                    ' Types 3 to 6 are handled above. Single types 0 to 2 and the multi zero and
                    ' numeric types 7 to 10 use AnswerCount; the multi alpha types 11 and 12 fall
                    ' to the else branch and use ResponseCount.
                    If oType < QuestionType.MultiAlpha_Duplicates Then
                        'Single, multi zero/numeric 2-10
                        If AnswerCount < 2 Or AnswerCount > 10 Then Throw New System.Exception("Invalid AnswerCount value")
                        QuestionData(Index) = oType + AnsCnt(AnswerCount)
                    Else
                        'Alpha
                        If ResponseCount < 2 Or ResponseCount > 10 Then Throw New System.Exception("Invalid ResponseCount value")
                        QuestionData(Index) = oType + AnsCnt(ResponseCount)
                    End If


            End Select
        End Sub

    End Class

#End Region

#Region "Events"

    ''' <summary>
    ''' Action is ByRef and starts as Ineligible; TestIndex is the computed position.
    ''' </summary>
    Public Delegate Sub DeviceWakeupEventHandler(ByVal Receiver As String, ByVal DeviceID As String, ByVal TestIndex As Integer, ByVal Version As String, ByVal Language As String, ByRef Action As WakeupAction)
    Public Event DeviceWakeup As DeviceWakeupEventHandler

    ''' <summary>
    ''' Accept is ByRef and starts True.
    ''' </summary>
    Public Delegate Sub UserIDCheckEventHandler(ByVal Receiver As String, ByVal DeviceID As String, ByVal UserID As String, ByRef Accept As Boolean)
    Public Event UserIDCheck As UserIDCheckEventHandler

    Public Delegate Sub TestStartedEventHandler(ByVal Receiver As String, ByVal DeviceID As String)
    Public Event TestStarted As TestStartedEventHandler

    Public Delegate Sub TestResponseEventHandler(ByVal Receiver As String, ByVal DeviceID As String, ByVal Question As Integer, ByVal Response As String)
    Public Event TestResponse As TestResponseEventHandler

    Public Delegate Sub TestVersionSetEventHandler(ByVal Receiver As String, ByVal DeviceID As String, ByVal Version As String)
    Public Event TestVersionSet As TestVersionSetEventHandler

    Public Delegate Sub TestSentEventHandler(ByVal Receiver As String, ByVal DeviceID As String, ByVal Responses() As String)
    Public Event TestSent As TestSentEventHandler

    ''' <summary>
    ''' Top and Bottom are ByRef, start empty and are sent to the device as set.
    ''' </summary>
    Public Delegate Sub FinalResponseRequestEventHandler(ByVal Receiver As String, ByVal DeviceID As String, ByRef Top As String, ByRef Bottom As String)
    Public Event FinalResponseRequest As FinalResponseRequestEventHandler

#End Region

#End Region

#Region "Internal"

#Region "Classes"

    ''' <summary>
    ''' Pairs an HID event kind with its arguments until the timer processes it.
    ''' </summary>
    Private Class NXTEvent
        Public Type As NXTEventType
        Public Data As NXTTestResponseEventArgs
        Public Sub New(ByVal iType As NXTEventType, ByVal oData As NXTTestResponseEventArgs)
            Type = iType
            Data = oData
        End Sub
    End Class

#End Region

#Region "Enumerations"

    Private Enum NXTEventType As Integer
        NXTTestMessage = 0
        NXTTestBlock = 1
        NXTTestResponse = 2
        NXTTestSend = 3
    End Enum

#End Region

#Region "Methods"

    Private Sub AddNXTEvent(ByVal iType As NXTEventType, ByVal oData As NXTTestResponseEventArgs)
        ' Receiver threads enqueue while the timer dequeues, so both hold the queue's lock.
        SyncLock oNXTEvents
            oNXTEvents.Enqueue(New NXTEvent(iType, oData))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Normalises version keys: "007" becomes "7", "000" becomes "0" and "a1" becomes "A1".
    ''' Tests and device replies both pass through it, so "07" and "7" name the same test.
    ''' </summary>
    Private Function VersionMatch(ByVal sVersion As String) As String

        'Need to match version without leading zeros.  Make sure
        'the version is converted to uppercase also

        sVersion = UCase(sVersion)
        Do While sVersion.StartsWith("0") AndAlso sVersion.Length > 1
            sVersion = sVersion.Substring(1)
        Loop
        Return sVersion
    End Function

    ''' <summary>
    ''' Builds the key that the constructor compares against. The name's character codes are
    ''' summed and the sum is put in front of the name, so "AB" hashes "131AB". The MD5 is then
    ''' written as 32 uppercase hex digits and the last digit is moved to the front.
    ''' </summary>
    Private Function GenKey(ByVal NewValue As String) As String
        Dim MD5 As New MD5CryptoServiceProvider()
        Dim bytValue(), bytHash() As Byte
        Dim CharSum As Integer = 0

        For x As Integer = 0 To NewValue.Length - 1
            CharSum += Asc(NewValue.Substring(x, 1))
        Next

        bytValue = System.Text.Encoding.UTF8.GetBytes(CharSum.ToString & NewValue)
        bytHash = MD5.ComputeHash(bytValue)
        Dim sTemp As New System.Text.StringBuilder(32)
        For count As Integer = 0 To bytHash.Length - 1
            ' Each hash byte becomes exactly two uppercase hex digits, so the result is always
            ' 32 characters.
            sTemp.AppendFormat("{0,2:X2}", bytHash(count))
        Next
        ' Rotates right by one character, e.g. "0123...EF" becomes "F0123...E".
        Return sTemp.ToString.Substring(sTemp.ToString.Length - 1, 1) & sTemp.ToString.Substring(0, sTemp.ToString.Length - 1)
    End Function

#End Region

#End Region

#Region "Attached Events and Methods"

    ''' <summary>
    ''' Creates the HIDDevice only once. If Initialize returns anything but 1, the object is
    ''' dropped so a later call tries again. Receivers are re-enumerated on every call.
    ''' </summary>
    Private Function InitializeHID() As Boolean
        If oDevices Is Nothing Then
            oDevices = New HIDDevice
            Dim i As Integer = oDevices.Initialize("YOUR_HID_LICENSE_KEY")
            If (i <> 1) Then
                oDevices = Nothing
                Return False
            End If
        End If

        ' Cleared first so Refresh rebuilds the list rather than appending duplicates.
        oReceivers.Clear()
        iReceiverCount = oDevices.Enumerate()

        Try
            For i As Integer = 0 To iReceiverCount - 1
                Dim sTemp As String = oDevices.AvailableDevices(i)
                ' Only receivers whose ConnectToHID returns 0 are kept, so ReceiverCount can
                ' be lower than iReceiverCount. If an exception occurs, the receivers added
                ' before it stay in the list.
                If oDevices.ConnectToHID(sTemp) = 0 Then oReceivers.Add(sTemp)
            Next
        Catch ex As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' A device without a version assignment gets no block at all. A device with one always
    ''' gets the full QuestionData of its assigned test.
    ''' </summary>
    Private Sub ProcessNXTTestBlock(ByVal e As NXTTestResponseEventArgs)

        If oVersionAssignments.ContainsKey(e.DeviceId) Then
            'Go get the correct data block using the version assigned to this device
            Dim oT As Test = oVersionAssignments.Item(e.DeviceId)
            'We have the data block, now we need to build the message, then send it
            oDevices.SendTestBlock(e.DeviceId, e.SubCommand, oT.QuestionData)

            ' Block 0 is taken as the start of a test, so TestStarted fires once per start.
            If e.SubCommand = 0 Then RaiseEvent TestStarted(e.SerialNumber, e.DeviceId)
        End If

    End Sub

    Private Sub ProcessNXTTestMessage(ByVal e As NXTTestResponseEventArgs)

        Select Case e.SubCommand
            Case &HF1

                'This is a wake up request
                Dim iTestAction As WakeupAction = WakeupAction.Ineligible
                Dim iQuestionNumber As Integer = 0

                ' Fixed layout: bytes 2-7 hold the position, 8-10 the version and 11-13 the
                ' language. Data shorter than 14 bytes makes GetString throw.
                Dim sSN As String = System.Text.Encoding.ASCII.GetString(e.Data, 2, 6)
                Dim sVersion As String = System.Text.Encoding.ASCII.GetString(e.Data, 8, 3)
                Dim sLanguage As String = System.Text.Encoding.ASCII.GetString(e.Data, 11, 3)

                If IsNumeric(sSN) Then
                    ' The six-character field plus one, e.g. "000005" gives 6. A non-numeric
                    ' field starts at 1.
                    iQuestionNumber = Val(sSN) + 1
                Else
                    iQuestionNumber = 1
                End If

                RaiseEvent DeviceWakeup(e.SerialNumber, e.DeviceId, iQuestionNumber, sVersion, sLanguage, iTestAction)
                Select Case iTestAction
                    Case WakeupAction.Ineligible
                        oDevices.SendTestStartResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.Ineligible, iQuestionNumber)
                    Case WakeupAction.Resend
                        oDevices.SendTestStartResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.Resend, iQuestionNumber)
                    ' Resume sends the same Resend start mode as the case above, so the device
                    ' cannot tell the two apart.
                    Case WakeupAction.Resume
                        oDevices.SendTestStartResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.Resend, iQuestionNumber)
                    Case WakeupAction.StartNew
                        'Check to see if we are going to prompt for a version
                        If oTests.Count > 1 Then
                            bVersionPrompt = True
                        Else
                            bVersionPrompt = False
                            'There is only one test to use, use this one
                            If Not oVersionAssignments.ContainsKey(e.DeviceId) Then
                                ' oTests holds exactly one test here, so Values(0) is that
                                ' test.
                                oVersionAssignments.Add(e.DeviceId, oTests.Values(0))
                            Else
                                oVersionAssignments.Item(e.DeviceId) = oTests.Values(0)
                            End If

                        End If

                        oDevices.SendTestStartResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.NewTest, iQuestionNumber)
                End Select
            Case &HF2
                'This is a version response
                Dim sVersion As String = VersionMatch(System.Text.Encoding.ASCII.GetString(e.Data, 0, 3))
                If oTests.ContainsKey(sVersion) Then
                    'We have a matching version, set it to the correct version and assign the questions
                    Dim oT As Test = oTests.Item(sVersion)
                    If Not oVersionAssignments.ContainsKey(e.DeviceId) Then
                        oVersionAssignments.Add(e.DeviceId, oT)
                    Else
                        oVersionAssignments.Item(e.DeviceId) = oT
                    End If

                    oDevices.SendTestVersionResponse(e.DeviceId, True, False, iStudentMode, iResultsMode, True, oT.QuestionCount)
                    RaiseEvent TestVersionSet(e.SerialNumber, e.DeviceId, oT.Version)
                Else
                    'We don't have an assignment to this version.  Prompt to set a version
                    oDevices.SendTestVersionResponse(e.DeviceId, True, False, iStudentMode, iResultsMode, False, 0)
                End If

            Case &HF3
                'This is a UserID Check
                Dim bResult As Boolean = True

                If oVersionAssignments.ContainsKey(e.DeviceId) Then
                    Dim oT As Test = oVersionAssignments.Item(e.DeviceId)
                    ' The 16 bytes are passed untrimmed. bResult starts True, so with no
                    ' handler the ID is accepted.
                    RaiseEvent UserIDCheck(e.SerialNumber, e.DeviceId, System.Text.Encoding.ASCII.GetString(e.Data, 0, 16), bResult)
                    oDevices.SendTestUserIDVerifyResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, bResult, oT.QuestionCount)
                Else
                    ' Without a version assignment, the ID is rejected and UserIDCheck is not
                    ' raised.
                    oDevices.SendTestUserIDVerifyResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, False, 0)
                End If

            Case &HF4

                If oVersionAssignments.ContainsKey(e.DeviceId) Then
                    Dim oT As Test = oVersionAssignments.Item(e.DeviceId)
                    oDevices.SendTestInfoResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.NewTest, oT.QuestionCount)
                Else
                    ' A question count of 0 tells an unassigned device there is no test.
                    oDevices.SendTestInfoResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.NewTest, 0)
                End If

            Case &HF5

                If oVersionAssignments.ContainsKey(e.DeviceId) Then
                    Dim oT As Test = oVersionAssignments.Item(e.DeviceId)
                    oDevices.SendTestDescriptionResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.NewTest, oT.Name)
                Else
                    oDevices.SendTestDescriptionResponse(e.DeviceId, bVersionPrompt, False, iStudentMode, iResultsMode, HIDDevice.TestStartMode.NewTest, "")
                End If

            Case &HF6
                'This is a request to alter the display
                Dim [sTop] As String = ""
                Dim sBottom As String = ""
                ' Both lines start empty and go to the device as empty strings unless a
                ' handler fills them.
                RaiseEvent FinalResponseRequest(e.SerialNumber, e.DeviceId, [sTop], sBottom)
                oDevices.SendTestResults(e.DeviceId, [sTop], sBottom)
        End Select
    End Sub

    Private Sub ProcessNXTTestResponse(ByVal e As NXTTestResponseEventArgs)

        ' Status is passed on as the question number; the whole data block, trimmed, is the
        ' response.
        Dim sResponse As String = Trim(System.Text.Encoding.ASCII.GetString(e.Data))
        RaiseEvent TestResponse(e.SerialNumber, e.DeviceId, e.Status, sResponse)

    End Sub

    ''' <summary>
    ''' Splits the first Status bytes of Data, capped at its length, on &amp;H1C separators,
    ''' always giving at least one entry. Example: Status 3 with bytes 41 1C 42 gives {"A",
    ''' "B"}; a trailing separator adds an empty last entry.
    ''' </summary>
    Private Sub ProcessNXTTestSend(ByVal e As NXTTestResponseEventArgs)
        Dim x As Integer
        Dim iStartIndex As Integer = 0
        Dim sTemp As String
        Dim slResponse As New List(Of String)

        Dim iLength As Integer = Math.Min(e.Status, e.Data.Length)

        For x = 0 To iLength - 1            'Find the EOT character

            If e.Data(x) = &H1C Then
                sTemp = Trim(System.Text.Encoding.ASCII.GetString(e.Data, iStartIndex, x - iStartIndex))
                slResponse.Add(sTemp)
                iStartIndex = x + 1     'Set the start point to the other side of the EOT
            End If
        Next
        ' After the loop, x equals iLength, so this takes the text after the last separator.
        ' If there is no separator it takes the whole range, and a zero length gives one empty
        ' string.
        sTemp = Trim(System.Text.Encoding.ASCII.GetString(e.Data, iStartIndex, x - iStartIndex))
        slResponse.Add(sTemp)


        RaiseEvent TestSent(e.SerialNumber, e.DeviceId, slResponse.ToArray())
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Returns the number of receivers available for polling
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' After attaching a TestingPoll object to a receiver, the receiver is engaged in polling exchanges and will other Property or method calls will fail until 
    ''' the TestingPoll object is detached from the receiver allowing others to use receiver information.  This property returns the number of receivers NOT attached to other devices
    ''' </remarks>
    Public ReadOnly Property ReceiverCount() As Integer
        Get
            Return oReceivers.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the channel for a receiver
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' If a receiver has already had polling started for it then modifying the channel will succeed but the channel will not be changed until polling is stopped and restarted.
    ''' </remarks>
    Default Public Property Channel(ByVal Index As Integer) As String
        Get
            ' Only the upper bound is checked; past the end the getter returns Nothing and the
            ' setter does nothing.
            If Index < oReceivers.Count Then
                Return oDevices.GetRFChannel(oReceivers(Index))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As String)
            If Index < oReceivers.Count Then
                oDevices.SetRFChannel(oReceivers(Index), Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the ReceiverID of the specified receiver
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ReceiverID(ByVal Index As Integer) As String
        Get
            If Index < oReceivers.Count Then
                Return oReceivers.Item(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the version of firmware associated with this receiver
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Version(ByVal Index As Integer) As String
        Get
            If Index < oReceivers.Count Then
                Return oDevices.GetVersion(oReceivers(Index))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the type of receiver as "legacy" or "C3K"
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Type(ByVal Index As Integer) As String
        Get
            If Index < oReceivers.Count Then
                ' This is HIDDevice's GetType taking a receiver ID, not Object.GetType.
                Return oDevices.GetType(oReceivers(Index))
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Events are handled one at a time in the order they arrived. The loop runs until the
    ''' queue is empty, since a non-zero Count reads as True.
    ''' </summary>
    Private Sub oTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles oTimer.Elapsed
        ' Ticks of a 1 ms timer can overlap: the lock lets one tick at a time drain the queue.
        SyncLock oNXTEvents
            oTimer.Stop()
            Try
                Do While oNXTEvents.Count

                    Dim o As NXTEvent = oNXTEvents.Dequeue
                    Select Case o.Type
                        Case NXTEventType.NXTTestBlock : ProcessNXTTestBlock(o.Data)
                        Case NXTEventType.NXTTestMessage : ProcessNXTTestMessage(o.Data)
                        Case NXTEventType.NXTTestResponse : ProcessNXTTestResponse(o.Data)
                        Case NXTEventType.NXTTestSend : ProcessNXTTestSend(o.Data)
                    End Select
                Loop
            Finally
                ' Started again even when a handler throws.
                oTimer.Start()
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' The HID handlers only enqueue, so public events are never raised from the HID callback
    ''' thread.
    ''' </summary>
    Private Sub oDevices_NXTTestBlock(ByVal sender As Object, ByVal e As NXTTestResponseEventArgs) Handles oDevices.NXTTestBlock
        AddNXTEvent(NXTEventType.NXTTestBlock, e)
    End Sub

    Private Sub oDevices_NXTTestMessage(ByVal sender As Object, ByVal e As NXTTestResponseEventArgs) Handles oDevices.NXTTestMessage
        AddNXTEvent(NXTEventType.NXTTestMessage, e)
    End Sub

    Private Sub oDevices_NXTTestResponse(ByVal sender As Object, ByVal e As NXTTestResponseEventArgs) Handles oDevices.NXTTestResponse
        AddNXTEvent(NXTEventType.NXTTestResponse, e)
    End Sub

    Private Sub oDevices_NXTTestSend(ByVal sender As Object, ByVal e As NXTTestResponseEventArgs) Handles oDevices.NXTTestSend
        AddNXTEvent(NXTEventType.NXTTestSend, e)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Starts testing on one or more receivers
    ''' </summary>
    ''' <param name="Tests">A set of Test objects to add to the testing set</param>
    ''' <param name="iStudentIDMode">The StudentID prompt mode to use when polling is started</param>
    ''' <param name="iResultsMessage">The results mode to use when polling is started</param>
    ''' <returns></returns>
    ''' <remarks>When polling is started, a set of start conditions are sent to each receiver.  To ignore a particular value, set to "Nothing"</remarks>
    Public Function StartTesting(ByVal Tests() As Test, ByVal iStudentIDMode As StudentIDEntry, ByVal iResultsMessage As ResultDisplay) As Boolean
        ' EndTesting must be called before a new start.
        If bIsTesting Then Throw New System.Exception("Already Testing")

        'Remove any existing tests
        oTests.Clear()

        'Add tests to the existing test set, make sure that any version matches in the current set are not
        'overwritten.  This limits the need for many small add sessions.  This check allows "all tests" to
        'be shared between a number of other testing sets.
        For x As Integer = 0 To Tests.Length - 1
            'Make sure that the tests are valid
            If Tests(x) Is Nothing Then Continue For
            ' For each normalised version, the first test wins; later duplicates and Nothing
            ' entries are skipped.
            Dim sVersion As String = VersionMatch(Tests(x).Version)
            If oTests.ContainsKey(sVersion) Then Continue For
            'Found a test, add it to the set
            oTests.Add(sVersion, Tests(x))
        Next

        iStudentMode = iStudentIDMode
        iResultsMode = iResultsMessage

        'Determine if we need a Version prompt
        bVersionPrompt = oTests.Count > 1

        ' With no usable test this returns False and no receiver is touched. The modes and
        ' prompt flag set above stay as assigned.
        If oTests.Count = 0 Then Return False
        bIsTesting = True

        For Each sDeviceID As String In oReceivers
            ' Sets the same receive mode Refresh uses before polling starts, then enables test
            ' questions. Only StartTesting makes the ModifyPolling call.
            oDevices.SetAdvReceiveMode(sDeviceID, HIDDevice.AdvReceiverModes.TestMode)
            oDevices.StartPolling(sDeviceID)
            oDevices.ModifyPolling(sDeviceID, HIDDevice.NXT_TEST_QUESTION_ENABLED, True)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds a Test object to the testing set
    ''' </summary>
    ''' <param name="oTest">The Test object to add</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddTest(ByVal oTest As Test) As Boolean
        ' Works only while testing. Returns False when the normalised version is already
        ' present.
        If Not bIsTesting Then Return False
        'Add tests to the existing test set, make sure that any version matches in the current set are not
        'overwritten.  This limits the need for many small add sessions.  This check allows "all tests" to
        'be shared between a number of other testing sets.
        'Make sure that the tests are valid
        Dim sVersion As String = VersionMatch(oTest.Version)
        If oTests.ContainsKey(sVersion) Then Return False
        'Found a test, add it to the set
        oTests.Add(sVersion, oTest)
        'Determine if we need a Version prompt
        bVersionPrompt = oTests.Count > 1
        Return True
    End Function

    ''' <summary>
    ''' Stops testing on all receivers
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndTesting()
        ' oVersionAssignments is not cleared, so a device keeps its last Test object until a
        ' new wakeup or version reply replaces it.
        For Each Device As String In oReceivers
            oDevices.StopPolling(Device)
        Next
        oTests.Clear()
        bIsTesting = False
    End Sub

    ''' <summary>
    ''' Refreshes the list of system receivers
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh()
        ' While testing, polling restarts on every receiver in the rebuilt list.
        InitializeHID()
        If bIsTesting Then
            For Each Device As String In oReceivers
                oDevices.SetAdvReceiveMode(Device, HIDDevice.AdvReceiverModes.TestMode)
                oDevices.StartPolling(Device)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns if this device is currently testing or if no testing is being done
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsTesting() As Boolean
        Get
            Return bIsTesting
        End Get
    End Property


#End Region

End Class
