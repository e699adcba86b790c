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

    ''' <summary>
    ''' Each test gets its own keypad input file. The constructor points KEYPAD_INPUT at it, and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly Keys As String = Path.GetTempFileName()
    Private ReadOnly P As New pollerLink.Poller
    ''' <summary>
    ''' These counters are raised by the Poller's callbacks and compared once each test has waited.
    ''' </summary>
    Private Added, Removed, Responses As Integer

    Public Sub New()
        ' xUnit creates a new instance for each test, so this setup and Dispose run around every
        ' test.
        Environment.SetEnvironmentVariable("KEYPAD_INPUT", Keys)
        P.DeviceAdded = Sub() Added += 1
        P.DeviceRemoved = Sub() Removed += 1
        P.ResponseReceived = Sub() Responses += 1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        P.Destroy()
        ReceiverManager.closeInstance()
        Environment.SetEnvironmentVariable("SIM_RECEIVERS", "none")
        ' The shared HID manager lists devices once with no simulated receivers before the
        ' variables are cleared.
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
        ' No database answers at this address, yet Init completes and leaves the connection
        ' closed.
        P.Init("127.0.0.3")
        Assert.Equal(ConnectionState.Closed, P.conn.State)
        ' The SDK's licence is refused: there is no receiver manager, and polling does not start.
        Assert.False(P.PInterface2.StartPolling())
        ' A response with no database is not stored, and not reported.
        Dim d As New Device, r As New Response
        d.setId("ABC123") : r.setDevice(d) : r.setResponse("1")
        ' The SDK listener is private, so reflection fetches it to feed a response directly,
        ' without a receiver.
        Dim listener = DirectCast(Member(P.PInterface2, "_listener"), PresentationListener)
        listener.responseReceivedEvent(r)
        Assert.Equal(0, Responses)
        ' Once the connection is open, the same response is stored and counted.
        P.SetIP("127.0.0.1")
        Assert.Equal(ConnectionState.Open, P.conn.State)
        listener.responseReceivedEvent(r)
        Assert.Equal(1, Responses)
        ' A new host name reconnects, and the data source follows it.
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
        ' The first response adds one 'Auto Generated' device and the second reuses it, so there
        ' is one row with both responses stored against it.
        Assert.Equal(1, Count("select count(*) from devices where uid=@0 and notes='Auto Generated'", id))
        Assert.Equal(2, Count("select count(*) from responses r join devices d on d.id=r.device_id where d.uid=@0 and r.value in ('3','5')", id))
    End Sub

    <Fact>
    Public Sub ReceiversFromThreeOnArePolledTogetherAndOlderOnesIgnoredMeanwhile()
        Manager("RRRF-04:0400A001")
        P.Init("127.0.0.1")
        ' One receiver from 3 on is found, counted once through DeviceAdded, and polled without a
        ' StartPolling call.
        Assert.Equal(1, P.NumDevices)
        Assert.Equal(1, Added)
        Assert.True(P.PInterface2.IsPolling)
        ' Starting again stops the presentation that runs.
        Dim first As Object = Field(P.PInterface2, "_presentation")
        P.PInterface2.StartPolling()
        Assert.False(Field(first, "isStarted"))
        ' A second receiver restarts the presentation on both.
        Refresh("RRRF-04:0400A001,RRRF-03:0300B001")
        Assert.Equal(2, Added)
        ' The "@serial" prefix sends this press to the added RRRF-03 receiver only, which proves
        ' it is polled.
        Press("@0300B001 " & NewKeypad() & " 4")
        Assert.True(WaitUntil(Function() Responses = 1))
        ' The RRRF-02 receiver raises the device count to 3 but not Added, and polling goes on.
        Refresh("RRRF-04:0400A001,RRRF-03:0300B001,RRRF-02:02C001")
        Assert.Equal(3, P.NumDevices)
        Assert.Equal(2, Added)
        Assert.True(P.PInterface2.IsPolling)
        ' The receivers that stay are still polled when one goes, the one below 3.0 with them,
        ' as a restart for an added receiver also takes it.
        Refresh("RRRF-04:0400A001,RRRF-02:02C001")
        Assert.Equal(1, Removed)
        Assert.True(P.PInterface2.IsPolling)
        ' With the last receiver from 3 on gone, Removed reaches 2 and polling continues with the
        ' RRRF-02 one alone.
        Refresh("RRRF-02:02C001")
        Assert.Equal(1, P.NumDevices)
        Assert.Equal(2, Removed)
        Assert.True(P.PInterface2.IsPolling)
    End Sub

    <Fact>
    Public Sub AReceiverBelowThreeGoesToPollWhoseLicenceRefuses()
        Manager("none")
        P.Init("127.0.0.1")
        ' With no receiver from 3 on, the RRRF-02 receiver goes to Poll, whose licence check
        ' throws out of Refresh. No version 3 driver remains and nothing is counted as added.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Refresh("RRRF-02"))
        Assert.Equal("Please enter a valid license.", ex.Message)
        Assert.Null(P.PInterface2)
        Assert.False(P.PInterface.IsPolling)
        Assert.Equal(0, Added)
        ' A second one, as the driver below 3.0 reports it, finds the version 3 driver already gone.
        Dim addDevice As [Delegate] = Field(P.PInterface, "AddDeviceEventEvent")
        ex = Assert.ThrowsAny(Of Exception)(Function() addDevice.DynamicInvoke("12345", "2.9"))
        Assert.Equal("Please enter a valid license.", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub DestroyStopsTheCheckTimerOfTheDriverBelowThree()
        Simulate("none")
        Dim driver As New pollerLink.PollerInterface
        ' Init, past Poll's licence: the poll, then the timer that checks it.
        GetType(pollerLink.PollerInterface).GetField("oDevices", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(driver, NewPoll())
        ' The timer is started by hand so that Destroy has a running one to stop.
        Dim timer As Timers.Timer = Field(driver, "checkDeviceTimer")
        timer.Start()
        driver.Destroy()
        Assert.False(timer.Enabled)
    End Sub

    <Fact>
    Public Sub DestroyStopsPollingShutsTheDriversAndClosesTheDatabase()
        Manager("RRRF-04")
        P.Init("127.0.0.1")
        ' The driver is kept here because Destroy clears the property.
        Dim driver As pollerLink.PollerInterface2 = P.PInterface2
        P.Destroy()
        Assert.Null(P.PInterface2)
        Assert.False(driver.IsPolling)
        Assert.Null(Instance())
        Assert.Equal(ConnectionState.Closed, P.conn.State)
    End Sub

    <Fact>
    Public Sub AppsPollerRecordsAResponseTheSameWay()
        ' The app's Poller raises the same callbacks into the same counters, so the assertions
        ' carry over.
        Dim app As New Global.Poller With {.ResponseReceived = Sub() Responses += 1, .DeviceAdded = Sub() Added += 1}
        Manager("RRRF-04:0400E001")
        app.Init("127.0.0.1")
        Dim id As String = NewKeypad()
        Press(id & " 2")
        Assert.True(WaitUntil(Function() Responses = 1))
        ' A second receiver from 3 on is added while polling; when it goes, the first is still polled.
        Refresh("RRRF-04:0400E001,RRRF-03:0300E002")
        Assert.Equal(2, Added)
        Refresh("RRRF-04:0400E001")
        Assert.True(app.PInterface2.IsPolling)
        app.Destroy()
        Assert.Equal(1, Count("select count(*) from responses r join devices d on d.id=r.device_id where d.uid=@0 and d.notes='Auto Generated' and r.value='2'", id))
    End Sub

    <Fact>
    Public Sub AppsPollerTakesASecondReceiverBelowThree()
        Dim app As New Global.Poller
        Manager("none")
        app.Init("127.0.0.1")
        ' Here the licence message reaches the test as the thrown exception's own message.
        Assert.Equal("Please enter a valid license.", Assert.ThrowsAny(Of Exception)(Sub() Refresh("RRRF-02")).Message)
        Dim addDevice As [Delegate] = Field(app.PInterface, "AddDeviceEventEvent")
        Assert.Equal("Please enter a valid license.", Assert.ThrowsAny(Of Exception)(Function() addDevice.DynamicInvoke("12345", "2.9")).InnerException.Message)
        app.Destroy()
    End Sub

    <Fact>
    Public Sub TheWindowShowsItsCountsAndClosesCleanly()
        Manager("RRRF-04")
        ' Showing the form creates its Poller, which finds the simulated RRRF-04 receiver.
        Dim f As New pollerLink.MainForm
        f.Show()
        Assert.Equal("Devices: 1   Responses: 0", f.Counts.Text)
        Press(NewKeypad() & " 1")
        Assert.True(WaitUntil(Function()
                                ' Queued window messages are processed on each check while the
                                ' test thread waits.
                                Application.DoEvents()
                                Return f.Counts.Text.EndsWith("Responses: 1")
                            End Function))
        ' Editing the address box moves the connection, as SetIP does.
        f.Address.Text = "localhost"
        Assert.Equal("localhost", f.ThePoller.conn.DataSource)
        ' Closing the form destroys its Poller, which releases the driver and closes the database.
        f.Close()
        Assert.Null(f.ThePoller.PInterface2)
        Assert.Equal(ConnectionState.Closed, f.ThePoller.conn.State)
    End Sub
End Class
