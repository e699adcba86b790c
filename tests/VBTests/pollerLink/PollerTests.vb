Imports System.IO
Imports com.codeminders.hidapi
Imports com.garbeno.responsecardsdk
Imports com.garbeno.responsecardsdk.presentation
Imports com.garbeno.responsecardsdk.receiver
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' pollerLink's Poller over simulated SDK receivers and the MariaDB of tests/db.sh.
''' </summary>
Public Class PollerTests
    Implements IDisposable

    Private ReadOnly Keys As String = Path.GetTempFileName()
    Private ReadOnly P As New pollerLink.Poller
    Private Added, Removed, Responses As Integer

    Public Sub New()
        Environment.SetEnvironmentVariable("KEYPAD_INPUT", Keys)
        P.DeviceAdded = Sub() Added += 1
        P.DeviceRemoved = Sub() Removed += 1
        P.ResponseReceived = Sub() Responses += 1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        P.Destroy()
        ReceiverManager.closeInstance()
        Environment.SetEnvironmentVariable("SIM_RECEIVERS", "none")
        HIDManager.getInstance().listDevices()
        Environment.SetEnvironmentVariable("SIM_RECEIVERS", Nothing)
        Environment.SetEnvironmentVariable("KEYPAD_INPUT", Nothing)
        File.Delete(Keys)
    End Sub

    Private Sub Press(ByVal ParamArray lines() As String)
        File.AppendAllText(Keys, String.Join(vbLf, lines) & vbLf)
    End Sub

    <Fact>
    Public Sub InitConnectsSetIPMovesAndNoDatabaseLeavesItRunning()
        P.Init("127.0.0.3")
        Assert.Equal(ConnectionState.Closed, P.conn.State)
        ' A response with no database is still reported.
        Dim d As New Device, r As New Response
        d.setId("ABC123") : r.setDevice(d) : r.setResponse("1")
        DirectCast(Member(P.PInterface2, "_listener"), PresentationListener).responseReceivedEvent(r)
        Assert.Equal(1, Responses)
        P.SetIP("127.0.0.1")
        Assert.Equal(ConnectionState.Open, P.conn.State)
        P.SetIP("localhost")
        Assert.Equal("localhost", P.conn.DataSource)
        Assert.Equal(ConnectionState.Open, P.conn.State)
    End Sub

    <Fact>
    Public Sub AnUnknownHandsetIsAddedAndThenReused()
        Manager("RRRF-04")
        P.Init("127.0.0.1")
        Dim id As String = NewKeypad()
        Press(id & " 3", id & " 5")
        Assert.True(WaitUntil(Function() Responses = 2))
        Assert.Equal(1, Count("select count(*) from devices where uid=@0 and notes='Auto Generated'", id))
        Assert.Equal(2, Count("select count(*) from responses r join devices d on d.id=r.device_id where d.uid=@0 and r.value in ('3','5')", id))
    End Sub

    <Fact>
    Public Sub ReceiversFromThreeOnArePolledTogetherAndOlderOnesIgnoredMeanwhile()
        Manager("RRRF-04:0400A001")
        P.Init("127.0.0.1")
        Assert.Equal(1, P.NumDevices)
        Assert.Equal(1, Added)
        Assert.True(P.PInterface2.IsPolling)
        ' A second receiver restarts the presentation on both.
        Refresh("RRRF-04:0400A001,RRRF-03:0300B001")
        Assert.Equal(2, Added)
        Press("@0300B001 " & NewKeypad() & " 4")
        Assert.True(WaitUntil(Function() Responses = 1))
        Refresh("RRRF-04:0400A001,RRRF-03:0300B001,RRRF-02:02C001")
        Assert.Equal(3, P.NumDevices)
        Assert.Equal(2, Added)
        Assert.True(P.PInterface2.IsPolling)
        Refresh("RRRF-02:02C001")
        Assert.Equal(1, P.NumDevices)
        Assert.Equal(2, Removed)
        Assert.False(P.PInterface2.IsPolling)
    End Sub

    <Fact>
    Public Sub AReceiverBelowThreeGoesToPollWhoseLicenceRefuses()
        Manager("none")
        P.Init("127.0.0.1")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Refresh("RRRF-02"))
        Assert.Equal("Please enter a valid license.", ex.Message)
        Assert.Null(P.PInterface2)
        Assert.False(P.PInterface.IsPolling)
        Assert.Equal(0, Added)
    End Sub

    <Fact>
    Public Sub DestroyStopsPollingShutsTheDriversAndClosesTheDatabase()
        Manager("RRRF-04")
        P.Init("127.0.0.1")
        Dim driver As pollerLink.PollerInterface2 = P.PInterface2
        P.Destroy()
        Assert.Null(P.PInterface2)
        Assert.False(driver.IsPolling)
        Assert.Null(Instance())
        Assert.Equal(ConnectionState.Closed, P.conn.State)
    End Sub

    <Fact>
    Public Sub AppsPollerRecordsAResponseTheSameWay()
        Dim app As New Global.Poller With {.ResponseReceived = Sub() Responses += 1}
        Manager("RRRF-04")
        app.Init("127.0.0.1")
        Dim id As String = NewKeypad()
        Press(id & " 2")
        Assert.True(WaitUntil(Function() Responses = 1))
        app.Destroy()
        Assert.Equal(1, Count("select count(*) from responses r join devices d on d.id=r.device_id where d.uid=@0 and d.notes='Auto Generated' and r.value='2'", id))
    End Sub

    <Fact>
    Public Sub TheWindowShowsItsCountsAndClosesCleanly()
        Manager("RRRF-04")
        Dim f As New pollerLink.MainForm
        f.Show()
        Assert.Equal("Devices: 1   Responses: 0", f.Counts.Text)
        Press(NewKeypad() & " 1")
        Assert.True(WaitUntil(Function()
                                Application.DoEvents()
                                Return f.Counts.Text.EndsWith("Responses: 1")
                            End Function))
        f.Address.Text = "localhost"
        Assert.Equal("localhost", f.ThePoller.conn.DataSource)
        f.Close()
        Assert.Null(f.ThePoller.PInterface2)
        Assert.Equal(ConnectionState.Closed, f.ThePoller.conn.State)
    End Sub
End Class
