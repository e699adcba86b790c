' Connects a receiver SDK to three events: receiver added, receiver removed, and response
' received. Init builds a license, gets the ReceiverManager, attaches a nested listener that turns
' receiverAdded and receiverRemoved into AddDeviceEvent and RemoveDeviceEvent, and reports
' receivers already present. StartPolling builds a Presentation over every current receiver, with
' a numeric single-response question and a second nested listener that turns each response into
' ReceivedResponseEvent. Whether a presentation exists is the whole polling state, so calls go
' Init, StartPolling, StopPolling, Destroy.
Imports RC_API_dotNet
Imports com.garbeno.responsecardsdk
Imports com.garbeno.responsecardsdk.receiver
Imports com.garbeno.responsecardsdk.internal
Imports com.garbeno.responsecardsdk.question
Imports com.garbeno.responsecardsdk.presentation
Imports com.garbeno.responsecardsdk.selfpaced
Public Class PollerInterface2
    Event AddDeviceEvent(ByVal ID As String, ByVal Version As String)
    Event RemoveDeviceEvent(ByVal ID As String, ByVal Version As String)
    Event ReceivedResponseEvent(ByVal ID As String, ByVal Version As String, ByVal Response As String)

    Private _presentation As Presentation
    Private _presentationSettingBuilder As PresentationSettingBuilder
    Private _selfpaced As New SelfPaced
    Private _receiverManager As ReceiverManager


    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the AddReceiver and RemoveReceiver
    ''' events this listener raises.
    ''' </summary>
    Private WithEvents _receiverListener As New ReceiverListener


#Region "receiver stuff"
    'receiverListener 
    Private Class ReceiverListener : Implements com.garbeno.responsecardsdk.receiver.ReceiverListener
        ''' <summary>
        ''' The SDK calls the interface methods below. Each one only re-raises the receiver as a
        ''' .NET event so the outer class can handle it through Handles.
        ''' </summary>
        Public Event AddReceiver(ByVal r As Receiver)
        Public Event RemoveReceiver(ByVal r As Receiver)
        Public Sub receiverAdded(ByVal r As Receiver) Implements com.garbeno.responsecardsdk.receiver.ReceiverListener.receiverAdded
            RaiseEvent AddReceiver(r)
        End Sub

        Public Sub receiverRemoved(ByVal r As Receiver) Implements com.garbeno.responsecardsdk.receiver.ReceiverListener.receiverRemoved
            RaiseEvent RemoveReceiver(r)
        End Sub
    End Class

    Private Delegate Sub AddReceiverDelegate(ByVal receiver As Receiver)
    Private Delegate Sub RemoveReceiverDelegate(ByVal receiver As Receiver)

    ''' <summary>
    ''' Invoke on a delegate runs AddReceiver at once on the SDK's calling thread. Nothing is
    ''' marshalled to another thread.
    ''' </summary>
    Private Sub _ReceiverListener_AddReceiver(ByVal r As Receiver) Handles _receiverListener.AddReceiver
        Dim d As AddReceiverDelegate
        d = AddressOf AddReceiver
        d.Invoke(r)
    End Sub

    Private Sub _ReceiverListener_RemoveReceiver(ByVal r As Receiver) Handles _receiverListener.RemoveReceiver
        Dim d As RemoveReceiverDelegate
        d = AddressOf RemoveReceiver
        d.Invoke(r)
    End Sub


    Public Sub AddReceiver(ByVal receiver As Receiver)
        ' Every receiver that passes through here, whether found at Init or announced later, is
        ' set to channel 1 before subscribers hear of it.
        receiver.setChannel(1)
        RaiseEvent AddDeviceEvent(receiver.getId, receiver.getFirmwareVersion)
    End Sub

    Public Sub RemoveReceiver(ByVal receiver As Receiver)
        RaiseEvent RemoveDeviceEvent(receiver.getId, receiver.getFirmwareVersion)
    End Sub
    ''' <summary>
    ''' Reports each receiver the manager already knows, for example indices 0 to 2 when there are
    ''' three. An exception from the SDK or from converting a list item to Receiver ends the loop
    ''' silently, and receivers before it have already been reported.
    ''' </summary>
    Private Sub UpdateReceivers()
        Try


            If Not (_receiverManager Is Nothing) Then
                Dim receivers As java.util.List = _receiverManager.getAllReceivers()
                If (receivers.size() > 0) Then
                    Dim count As Integer
                    For count = 0 To receivers.size() - 1
                        Dim r As Receiver = receivers.get(count)
                        AddReceiver(r)

                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region
#Region "Listener stuff"
    'listener part

    Private Class Listener : Implements PresentationListener, SelfPacedListener

        ''' <summary>
        ''' One instance serves every presentation. Only responseReceivedEvent forwards anything;
        ''' the other PresentationListener members ignore their input.
        ''' </summary>
        Public Event Response(ByVal response As Response)
        Public Event MessageReceived(ByVal device As Device, ByVal message As String)
        Public Event PresenterCardCommand(ByVal device As Device, ByVal command As PresenterCardCommand)
        Public Event ValidateParticipantLogin(ByVal device As Device, ByVal participant As Participant)

        Public Sub participantMessageReceivedEvent(ByVal d As Device, ByVal str As String) Implements PresentationListener.participantMessageReceivedEvent

        End Sub

        Public Sub presenterCardCommandReceivedEvent(ByVal d As Device, ByVal pcc As PresenterCardCommand) Implements PresentationListener.presenterCardCommandReceivedEvent

        End Sub

        Public Sub responseReceivedEvent(ByVal r As Response) Implements PresentationListener.responseReceivedEvent
            RaiseEvent Response(r)
        End Sub

        ''' <summary>
        ''' Every participant login is refused, for any device or participant.
        ''' </summary>
        Function isValidParticipantLogin(ByVal d As Device, ByVal p As Participant) As Boolean Implements PresentationListener.isValidParticipantLogin
            Return False
        End Function

#Region "selfpaced listeners that don't do anything"
        Public Sub finalSendEvent(ByVal d As Device, ByVal l As java.util.List) Implements SelfPacedListener.finalSendEvent

        End Sub

        ''' <summary>
        ''' Functions in this region have no Return, so VB hands back the type's default: Nothing
        ''' for objects, False for Booleans.
        ''' </summary>
        Function getFinalMessage(ByVal d As Device) As DisplayMessage Implements SelfPacedListener.getFinalMessage

        End Function

        Function getInitialMessage(ByVal d As Device) As DisplayMessage Implements SelfPacedListener.getInitialMessage

        End Function

        Function getQuestionList(ByVal d As Device) As QuestionList Implements SelfPacedListener.getQuestionList

        End Function

        Function isValidParticipant(ByVal d As Device, ByVal p As Participant) As Boolean Implements SelfPacedListener.isValidParticipant

        End Function

        Function isValidVersion(ByVal d As Device, ByVal str As String) As Boolean Implements SelfPacedListener.isValidVersion

        End Function

        Public Sub loginCancelledEvent(ByVal d As Device) Implements SelfPacedListener.loginCancelledEvent

        End Sub

        Function loginInitiatedEvent(ByVal d As Device) As SelfPacedMode Implements SelfPacedListener.loginInitiatedEvent

        End Function

        ''' <summary>
        ''' The 1 suffix is needed because both interfaces declare a member with this name and
        ''' signature, and one class cannot hold two such methods.
        ''' </summary>
        Public Sub participantMessageReceivedEvent1(ByVal d As Device, ByVal str As String) Implements SelfPacedListener.participantMessageReceivedEvent

        End Sub

        Public Sub presenterCardCommandReceivedEvent1(ByVal d As Device, ByVal pcc As PresenterCardCommand) Implements SelfPacedListener.presenterCardCommandReceivedEvent

        End Sub

        Public Sub responseReceivedEvent1(ByVal r As Response) Implements SelfPacedListener.responseReceivedEvent

        End Sub

        Function selfPacedTokenEvent(ByVal d As Device, ByVal str As String) As String Implements SelfPacedListener.selfPacedTokenEvent

        End Function

        Public Sub startingQuestionsEvent(ByVal d As Device) Implements SelfPacedListener.startingQuestionsEvent

        End Sub

        Public Sub waitingToStartEvent(ByVal d As Device) Implements SelfPacedListener.waitingToStartEvent

        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Every Presentation that StartPolling builds shares this listener, so responses from
    ''' successive polls all reach _listener_Response.
    ''' </summary>
    Private WithEvents _listener As New Listener

    Private Delegate Sub ReceivedResponseDelegate(ByVal response As Response)

    Private Sub _listener_MessageReceived(ByVal device As Device, ByVal message As String) Handles _listener.MessageReceived

    End Sub

    Private Sub _listener_PresenterCardCommand(ByVal device As Device, ByVal command As PresenterCardCommand) Handles _listener.PresenterCardCommand

    End Sub

    ''' <summary>
    ''' Runs on the thread that delivered the response; Invoke calls ReceivedResponse directly.
    ''' </summary>
    Private Sub _listener_Response(ByVal response As Response) Handles _listener.Response
        Dim d As ReceivedResponseDelegate
        d = AddressOf ReceivedResponse
        d.Invoke(response)
    End Sub

    Private Sub _listener_ValidateParticipantLogin(ByVal device As Device, ByVal participant As Participant) Handles _listener.ValidateParticipantLogin

    End Sub

    Private Sub ReceivedResponse(ByVal response As Response)
        Dim d As Device = response.getDevice()
        ' Reports the device's software version, unlike the receiver events, which carry the
        ' receiver's firmware version.
        RaiseEvent ReceivedResponseEvent(d.getId(), d.getSoftwareVersion(), response.getResponse())
    End Sub


#End Region
#Region "cool functions"


    ''' <summary>
    ''' If getInstance throws, _receiverManager stays Nothing, no receiver listener is set, no
    ''' device events are raised, and StartPolling and getFirstReceiver return False.
    ''' </summary>
    Public Sub Init()
        Dim l As License = New License
        l.setSalt("YOUR_LICENSE_SALT")
        l.setChecksum("YOUR_LICENSE_CHECKSUM")
        l.setLicense("Sample Licensee;20190819")
        Try
            _receiverManager = ReceiverManager.getInstance(l)
        Catch ex As Exception
            _receiverManager = Nothing
            Return
        End Try


        If Not (_receiverManager Is Nothing) Then
            _receiverManager.setReceiverListener(_receiverListener)
        End If

        ' Receivers already connected are reported after the listener is attached, each one
        ' through AddReceiver.
        Me.UpdateReceivers()

    End Sub


    Public Sub Destroy()

        ' Stops the presentation first, while the manager it uses is still open.
        If Me.IsPolling Then
            StopPolling()
        End If
        ReceiverManager.closeInstance()

    End Sub


    ''' <summary>
    ''' Polling means a Presentation object exists: StartPolling creates it and StopPolling clears
    ''' it. Receiver state plays no part.
    ''' </summary>
    Function IsPolling() As Boolean
        If IsNothing(_presentation) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True whether or not there was anything to stop. Clearing the builder as well means
    ''' the next StartPolling builds its settings from scratch.
    ''' </summary>
    Public Function StopPolling() As Boolean
        If IsPolling() Then
            _presentation.stop()
            _presentation = Nothing
            _presentationSettingBuilder = Nothing

        End If
        Return True
    End Function
    Public Function StartPolling() As Boolean
        ' Returns False when there is no manager or there are zero receivers, and in both cases
        ' any running presentation is left untouched.
        If _receiverManager Is Nothing Then Return False

        'get recievers
        Dim rec As java.util.List = _receiverManager.getAllReceivers()
        If rec.size() <= 0 Then
            Return False
        End If

        ' A presentation already running is stopped before the new one replaces it.
        StopPolling()

        'create a question, make the settings
        Dim q As Question = New SingleResponseMultipleChoice(MultipleChoiceType.NUMERIC)

        ' A fresh builder and presentation are made each time. The listener and receiver list are
        ' set on the builder before build() is called, so the settings handed to the presentation
        ' carry both.
        _presentationSettingBuilder = New PresentationSettingBuilder()
        _presentation = New Presentation()

        'send it up!
        _presentationSettingBuilder.setPresentationListener(_listener)

        _presentationSettingBuilder.setReceivers(rec)
        _presentation.setPresentationSetting(_presentationSettingBuilder.build())


        ' The question is attached before start(), so the poll opens as numeric single-response.
        _presentation.setQuestion(q)
        _presentation.start()

        Return True
    End Function

    Public Function getFirstReceiver() As String
        If _receiverManager Is Nothing Then Return False
        Dim receivers As java.util.List = _receiverManager.getAllReceivers()
        If (receivers.size() > 0) Then
        End If
        Return False
    End Function
#End Region

End Class
