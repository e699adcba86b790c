' Owns one HID device handle and the receivers found on it, and forwards the handle's data events
' as queued entries on the Poll given to the constructor. Initialize must run first: it builds the
' handle once, disconnects receivers from an earlier run, then wraps each enumerated serial that
' connects in an HIDReceiver. The polling calls fan out to every listed receiver under a one-slot
' semaphore. The mode properties are stored values that each receiver reads when it starts
' polling.
Option Strict On
Option Explicit On

Imports DalveRix

Friend Class HIDDevices
    Private Const kINITSTRING As String = "85EE46D056C2"

    Public Event Response(ByVal ReceiverID As String, ByVal DeviceId As String, ByVal Response As String)
    Public Event Feedback(ByVal ReceiverID As String, ByVal DeviceID As String, ByVal Feedback As String)
    Public Event UserData(ByVal ReceiverID As String, ByVal Deviceid As String, ByVal FName As String, ByVal LName As String, ByVal UserInfo As String)

    Friend WithEvents oHID As HIDDevice
    Private oReceivers As New List(Of HIDReceiver)
    ''' <summary>
    ''' A semaphore is not reentrant, so a call back into a locking method from inside a locked loop
    ''' would block forever.
    ''' </summary>
    Private oLock As New Threading.Semaphore(1, 1)
    Private oPoll As Poll

    Private iReceiveMode As Int32 = 0
    Private iAdvancedReceiveMode As Int32 = 0
    Private bZeroBased As Boolean
    Private bAllowDuplicates As Boolean

    Public Sub New(ByVal MyPoll As Poll)
        oPoll = MyPoll
    End Sub

    Public ReadOnly Property ReceiverCount() As Int32
        Get
            Return oReceivers.Count
        End Get
    End Property

    Default Public ReadOnly Property Receiver(ByVal Index As Int32) As iReceiver
        Get
            ' Out-of-range indexes give Nothing rather than an exception, and this read does not
            ' take oLock.
            If Index >= 0 AndAlso Index < oReceivers.Count Then
                Return oReceivers(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public Function Initialize() As Boolean
        Dim oCount As Int32
        Dim lCount As Int32
        Dim oReceiver As HIDReceiver
        Dim sSerial As String

        If oHID Is Nothing Then
            oHID = New HIDDevice()
            oCount = oHID.Initialize(kINITSTRING)

            ' Unless initialization reports exactly one device, the handle is dropped and the list
            ' emptied, so the next call starts over.
            If oCount <> 1 Then
                oLock.WaitOne()
                oReceivers.Clear()
                oLock.Release()
                oHID = Nothing
                Return False
            End If
        End If

        Try
            oLock.WaitOne()
            ' If a Disconnect throws, the loop ends there and the remaining receivers stay listed,
            ' because the exception is swallowed.
            While oReceivers.Count > 0
                oReceivers(0).Disconnect()
                oReceivers.RemoveAt(0)
            End While
        Catch
        Finally
            oLock.Release()
        End Try

        oCount = oHID.Enumerate()

        Try
            oLock.WaitOne()
            For lCount = 0 To oCount - 1
                sSerial = oHID.AvailableDevices(lCount)
                ' Success is a return of 0 here. HIDReceiver's constructor copies oHID, so the
                ' handle must already be assigned by this point.
                If oHID.ConnectToHID(sSerial) = 0 Then
                    oReceiver = New HIDReceiver(Me, sSerial)
                    oReceivers.Add(oReceiver)
                End If
            Next
        Catch oEx As Exception
        Finally
            oLock.Release()
        End Try

        ' Returns True even when nothing connected and ReceiverCount is 0.
        Return True
    End Function

    ''' <summary>
    ''' Each handler below only queues the event on oPoll with its kind. Alpha, multi-digit and
    ''' plain responses become Response, question data becomes Feedback, ID data becomes StudentID
    ''' and user data becomes UserData. Heartbeats are ignored.
    ''' </summary>
    Private Sub oHID_AlphaData(ByVal sender As Object, ByVal e As HIDResponseEventArgs) Handles oHID.AlphaData
        ' we are updating the response area here.
        oPoll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Response, e)
    End Sub
    Private Sub oHID_HeartBeat(ByVal ErrorCode As String, ByVal SerialNumber As String) Handles oHID.HeartBeat
        ' dont have to worry about it
    End Sub
    Private Sub oHID_MultiDigitData(ByVal sender As Object, ByVal e As HIDResponseEventArgs) Handles oHID.MultiDigitData
        oPoll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Response, e)
    End Sub
    Private Sub oHID_QuestionData(ByVal sender As Object, ByVal e As HIDResponseEventArgs) Handles oHID.QuestionData
        oPoll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Feedback, e)
    End Sub
    Private Sub oHID_Response(ByVal sender As Object, ByVal e As HIDResponseEventArgs) Handles oHID.Response
        oPoll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.Response, e)
    End Sub
    Private Sub oHID_IDData(ByVal sender As Object, ByVal e As HIDResponseEventArgs) Handles oHID.IDData
        oPoll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.StudentID, e)
    End Sub
    Private Sub oHID_UserData(ByVal sender As Object, ByVal e As HIDResponseEventArgs) Handles oHID.UserData
        oPoll.AddResponseEvent(Poll.HIDResponseEvent.eResponseEventType.UserData, e)
    End Sub


    ''' <summary>
    ''' The value is only stored, and receivers read it when polling starts, so a change takes
    ''' effect at the next start.
    ''' </summary>
    Public Property ReceiveMode() As Int32
        Get
            Return iReceiveMode
        End Get
        Set(ByVal Value As Int32)
            iReceiveMode = Value
        End Set
    End Property

    Public Sub StartCorrectPolling(ByVal sValid As String)
        Dim oReceiver As HIDReceiver
        Try
            oLock.WaitOne()
            ' An exception from one receiver ends the loop, so later receivers are not started.
            For Each oReceiver In oReceivers
                oReceiver.StartCorrectPolling(sValid)
            Next
        Catch oEx As Exception
        Finally
            oLock.Release()
        End Try
    End Sub

    Public Sub StartPolling()
        Dim oReceiver As HIDReceiver
        Try
            oLock.WaitOne()
            For Each oReceiver In oReceivers
                oReceiver.StartPolling()
            Next
        Catch oEx As Exception
        Finally
            oLock.Release()
        End Try
    End Sub

    Public Sub EndPolling()
        Dim oReceiver As HIDReceiver
        Try
            oLock.WaitOne()
            For Each oReceiver In oReceivers
                ' Each receiver is also marked Closed, so a later channel change will not restart
                ' it.
                oReceiver.EndPolling()
            Next
        Catch oEx As Exception
        Finally
            oLock.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Only StartPolling pushes this value to the device, and StartCorrectPolling does not; the
    ''' same holds for ZeroBased and AllowDuplicates.
    ''' </summary>
    Public Property AdvancedReceiveMode() As Int32
        Get
            Return iAdvancedReceiveMode
        End Get
        Set(ByVal Value As Int32)
            iAdvancedReceiveMode = Value
        End Set
    End Property

    Public Property ZeroBased() As Boolean
        Get
            Return bZeroBased
        End Get
        Set(ByVal Value As Boolean)
            bZeroBased = Value
        End Set
    End Property

    Public Property AllowDuplicates() As Boolean
        Get
            Return bAllowDuplicates
        End Get
        Set(ByVal Value As Boolean)
            bAllowDuplicates = Value
        End Set
    End Property

End Class
