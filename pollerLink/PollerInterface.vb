' Wraps one Poll instance so callers can start and stop numeric single-response polls and get
' answers and receiver changes as events. Init obtains the poll, wires its events to the handlers
' here, and starts a one-second timer that compares the receiver count and polling state with what
' it last saw. Init must run before StartPolling.
Imports System.Timers
Imports RC_API_dotNet
Public Class PollerInterface
    Event AddDeviceEvent(ByVal ID As String, ByVal Version As String)
    Event RemoveDeviceEvent(ByVal ID As String, ByVal Version As String)
    Event ReceivedResponseEvent(ByVal ID As String, ByVal Version As String, ByVal Response As String)

    Dim oDevices As Poll = Nothing

    Dim checkDeviceTimer As New Timer

    Dim ShouldBePolling As Boolean = False
    ''' <summary>
    ''' Every add and remove event reports this fixed ID rather than a per-receiver one.
    ''' </summary>
    Dim ShouldBePollingId As String = "12345"

    ''' <summary>
    ''' Last receiver count the timer saw. Init seeds it so that receivers already present are not
    ''' reported as additions.
    ''' </summary>
    Dim NumDevices As Integer = 0



    Sub ResponseHandler(ByVal ReceiverID As String, ByVal DeviceID As String, ByVal Response As String)
        ' The version is always reported as the fixed string "3.0", and ReceiverID is dropped.
        RaiseEvent ReceivedResponseEvent(DeviceID, "3.0", Response)

    End Sub

    Sub FeedbackHandler(ByVal ReceiverID As String, ByVal DeviceID As String, ByVal Feedback As String)

    End Sub

    Sub UserDataHandler(ByVal ReceiverID As String, ByVal DeviceID As String, ByVal FName As String, ByVal LName As String, ByVal UserInfo As String)

    End Sub

    ''' <summary>
    ''' System.Timers raises this on a thread-pool thread, so its events arrive off the caller's
    ''' thread. Example: with NumDevices 2 and ReceiverCount 1, NumDevices becomes 1 and one
    ''' RemoveDeviceEvent is raised, and the next branch then sees equal counts.
    ''' </summary>
    Private Sub checkDeviceTimer_tick(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        'checks if the poll dropped
        If IsNothing(oDevices) Then
            Return
        End If
        ' This repeats on every tick while a requested poll is not running, until StopPolling
        ' clears ShouldBePolling.
        If ShouldBePolling And Not oDevices.IsPolling Then
            RaiseEvent RemoveDeviceEvent(ShouldBePollingId, oDevices.Version(0))
        End If
        If NumDevices > oDevices.ReceiverCount Then
            NumDevices = oDevices.ReceiverCount
            RaiseEvent RemoveDeviceEvent(ShouldBePollingId, oDevices.Version(0))
        End If
        If NumDevices < oDevices.ReceiverCount Then
            NumDevices = oDevices.ReceiverCount
            RaiseEvent AddDeviceEvent(ShouldBePollingId, oDevices.Version(0))
        End If
    End Sub

    Public Sub Init()
        'PER DEVELOPER
        oDevices = Poll.GetInstance("Turning Technologies LLC", "YOUR_DEVELOPER_KEY", Nothing)

        'check if poll dops
        checkDeviceTimer.Enabled = True
        checkDeviceTimer.Interval = 1000
        NumDevices = oDevices.ReceiverCount

        AddHandler checkDeviceTimer.Elapsed, AddressOf checkDeviceTimer_tick
        checkDeviceTimer.Start()


        AddHandler oDevices.UserData, AddressOf Me.UserDataHandler
        AddHandler oDevices.Response, AddressOf Me.ResponseHandler
        AddHandler oDevices.Feedback, AddressOf Me.FeedbackHandler
    End Sub


    Public Sub Destroy()
        If IsNothing(oDevices) Then
            Return
        End If
        If Me.IsPolling Then
            StopPolling()
        End If
        oDevices.Shutdown()
        ' The check timer stops with the poll it watches.
        checkDeviceTimer.Dispose()
    End Sub


    Public Function StartPolling()
        If IsPolling() Then Return False

        ShouldBePolling = True

        oDevices.StartPoll(Poll.PollingModes.SingleResponse_Numeric)

        Return True
    End Function
    Public Function StopPolling()
        If IsNothing(oDevices) Then
            Return False
        End If
        ShouldBePolling = False
        oDevices.EndPoll()
        Return True
    End Function
    Public Function IsPolling() As Boolean
        If IsNothing(oDevices) Then
            Return False
        End If

        ' With no receivers this reports False even while the poll itself is running.
        If oDevices.ReceiverCount <= 0 Then
            Return False
        Else
            Return oDevices.IsPolling
        End If
    End Function


End Class
