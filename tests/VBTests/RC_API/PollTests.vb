Imports System.Reflection
Imports RC_API_dotNet
Imports Xunit

''' <summary>
''' Poll over simulated FTDI receivers (RF, legacy RF, IR) and HID receivers (current, legacy).
''' </summary>
Public Class PollTests

    Private Const AllKinds As String = "ftdi-rf,ftdi-rf-legacy,ftdi-ir,hid,hid-legacy"

    <Fact>
    Public Sub GetInstanceRefusesAKeyThatIsNotTheCompanys()
        ' The key here is refused, so GetInstance throws a plain Exception. Assert.Throws(Of
        ' Exception) demands that exact type, not a subclass of it.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Poll.GetInstance("Company", "0123456789ABCDEF0123456789ABCDEF"))
        Assert.Equal("Please enter a valid license.", ex.Message)
    End Sub

    <Fact>
    Public Sub ListsTheFtdiReceiversFirstAndTheHidReceiversAfterThem()
        Simulate(AllKinds)
        Dim p As Poll = NewPoll()
        Try
            Assert.Equal(5, p.ReceiverCount)
            ' Index 5 is one past the five receivers and yields empty strings for every property.
            ' The IR receiver reports "n/a" for version and channel, and the legacy HID receiver
            ' reports empty ones.
            Dim list = Enumerable.Range(0, 6).Select(Function(i) String.Join("|", p.ReceiverID(i), p.Version(i), p.Type(i), p.Channel(i)))
            Assert.Equal({"FTR001|1.2|RF|001", "FTL001|1.0|RF|001", "FTI001|n/a|IR|n/a", "HID001|2.9|C3K|001", "LEG001||legacy|", "|||"}, list)
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub SetsChannelsAndReadsThemBack()
        ' The ":CHN00n" suffixes give each simulated receiver a chosen serial, so frames in the
        ' SIM_SENT log can be matched by serial.
        Simulate("ftdi-rf:CHN001,ftdi-rf-legacy:CHN002,ftdi-ir:CHN003,hid:CHN004")
        Dim p As Poll = NewPoll()
        Try
            p.Channel(0) = "12"
            p.Channel(1) = "5"
            p.Channel(2) = "5"
            p.Channel(3) = "7"
            ' Channels read back zero-padded to three digits, so "12" becomes "012". The IR
            ' receiver takes the set but still reports "n/a".
            Assert.Equal({"012", "005", "n/a", "007"}, Enumerable.Range(0, 4).Select(Function(i) p.Channel(i)))
            ' The HID receiver is sent a frame for its new channel. It is matched as the serial
            ' followed by the hex text that the simulator logs.
            Assert.Contains("CHN004 02633030303703", Sent())
            ' FTDI channels run from 1 to 82; other values are ignored.
            p.Channel(0) = "83"
            ' Non-numeric text is ignored the same way as 83, so both channels keep the values set
            ' above.
            p.Channel(1) = "x"
            Assert.Equal({"012", "005"}, {p.Channel(0), p.Channel(1)})
            ' Setting a channel ends an open poll.
            p.StartPoll()
            ' Only the HID receiver's channel changes here, yet the whole Poll stops polling.
            p.Channel(3) = "8"
            Assert.False(p.IsPolling)
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub PollsInEachModeAndHandsOnKeypadInputFromEachKindOfReceiver()
        Simulate(AllKinds)
        Dim responses As New List(Of String)
        Dim p As Poll = NewPoll(responses)
        Try
            ' Every value of PollingModes is tried. SingleResponse_Zero is the one mode StartPoll
            ' rejects, and the rejection leaves no poll open. Every other mode must open a poll
            ' that EndPoll closes.
            For Each mode As Poll.PollingModes In [Enum].GetValues(GetType(Poll.PollingModes))
                If mode = Poll.PollingModes.SingleResponse_Zero Then
                    Assert.Equal("Unknown Polling Mode", Assert.Throws(Of Exception)(Sub() p.StartPoll(mode)).Message)
                    Assert.False(p.IsPolling)
                Else
                    p.StartPoll(mode)
                    Assert.True(p.IsPolling)
                    p.EndPoll()
                    Assert.False(p.IsPolling)
                End If
            Next
            p.StartPoll(Poll.PollingModes.SingleResponse)
            ' With no "@serial" prefix the line reaches every simulated receiver, so one press
            ' gives five responses. They are sorted because the receivers deliver them in no fixed
            ' order.
            Press("AAAAA1 3")
            Assert.Equal({"FTI001 AAAAA1 3", "FTL001 AAAAA1 3", "FTR001 AAAAA1 3", "HID001 AAAAA1 3", "LEG001 AAAAA1 3"}, WaitFor(responses, 5).OrderBy(Function(s) s))
            ' HID001 polls in the old mode until the new mode's data-mode command (p c 1) is sent.
            Dim dataMode As Integer = SentCount("HID001 0270633103")
            p.StartPoll(Poll.PollingModes.MultiResponse)
            ' This blocks for up to five seconds until the extra frame is logged. A press sent
            ' earlier would be answered by HID001 in the old mode.
            SentCount("HID001 0270633103", dataMode + 1)
            ' The "@HID001" prefix routes the line to that receiver alone, so exactly one more
            ' response arrives, bringing the total to six.
            Press("@HID001 AAAAA2 123")
            Assert.Equal("HID001 AAAAA2 123", WaitFor(responses, 6).Last())
            p.EndPoll()
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub MultiResponseNumericHandsOnTheTextsFromAHidReceiver()
        Simulate("hid")
        Dim responses As New List(Of String)
        Dim p As Poll = NewPoll(responses)
        Try
            p.StartPoll(Poll.PollingModes.MultiResponse_Numeric)
            ' MultiResponse_Numeric also ends with the data-mode command. Waiting for its first
            ' copy makes sure both lines are played in the new mode.
            SentCount("HID001 0270633103", 1)
            Press("AAAAA1 135", "AAAAA2 42")
            Assert.Equal({"HID001 AAAAA1 135", "HID001 AAAAA2 42"}, WaitFor(responses, 2))
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub EndPollStopsTheLegacyReceivers()
        Simulate("ftdi-rf-legacy,hid-legacy")
        Dim responses As New List(Of String)
        Dim p As Poll = NewPoll(responses)
        Try
            p.StartPoll()
            ' Before EndPoll, both legacy receivers hand on the press.
            Press("AAAAA1 3")
            Assert.Equal({"FTL001 AAAAA1 3", "LEG001 AAAAA1 3"}, WaitFor(responses, 2).OrderBy(Function(s) s))
            p.EndPoll()
            Press("AAAAA2 4")
            ' After EndPoll, WaitFor is given one second to reach three responses and must still
            ' hold only the two from before.
            Assert.Equal(2, WaitFor(responses, 3, 1000).Count)
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub StartPollInvalidNotificationPassesOnlyTheAnswerChoices()
        Simulate("ftdi-rf,ftdi-rf-legacy,hid")
        Dim responses As New List(Of String)
        Dim p As Poll = NewPoll(responses)
        Try
            ' With 3, the receivers are given the choices "1" to "3". The "4" presses fall outside
            ' them and are dropped, so only the two "3" presses come through.
            p.StartPollInvalidNotification(3)
            Assert.True(p.IsPolling)
            Press("@FTR001 AAAAA1 4", "@FTL001 AAAAA1 4", "@FTR001 AAAAA1 3", "@FTL001 AAAAA1 3")
            Assert.Equal({"FTL001 AAAAA1 3", "FTR001 AAAAA1 3"}, WaitFor(responses, 2).OrderBy(Function(s) s))
            ' The answer choices "123" go to each receiver: p d 1 '3' 1 2 3.
            Assert.Contains("FTR001 027064313331323303", Sent())
            Assert.Contains("HID001 027064313331323303", Sent())
        Finally
            p.Shutdown()
        End Try
        ' This is checked after Shutdown, so no late response was added during shutdown.
        Assert.Equal(2, responses.Count)
    End Sub

    <Fact>
    Public Sub AcceptUserDataAndFeedbackRaiseUserDataAndFeedback()
        Simulate("hid")
        Dim events As New List(Of String)
        Dim p As Poll = NewPoll()
        ' The tab-separated press comes through this handler split into three fields. The handler
        ' joins all event arguments with "|" so the assertion compares one string per event.
        AddHandler p.UserData, Sub(r, d, f, l, info) Add(events, r, d, f, l, info)
        ' Feedback text is trimmed because the simulated HID receiver pads texts with spaces.
        AddHandler p.Feedback, Sub(r, d, f) Add(events, r, d, f.TrimEnd())
        Try
            p.AcceptUserData = True
            p.AcceptFeedback = True
            p.StartPoll()
            ' AcceptUserData, AcceptFeedback and StartPoll each restart the poll, ending in data mode
            ' (p c 1): the lines are pressed once the third is sent.
            SentCount("HID001 0270633103", 3)
            Press("AAAAA1 Ann" & vbTab & "Lee" & vbTab & "7B", "AAAAA2 ?")
            ' The tabbed line arrives as UserData and "?" arrives as Feedback. No Response handler
            ' is attached, so these two are the only recorded events.
            Assert.Equal({"HID001|AAAAA1|Ann|Lee|7B", "HID001|AAAAA2|?"}, WaitFor(events, 2))
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub SimulateResponseArrivesFromNone()
        ' "none" simulates no receivers, so SimulateResponse is the only source of responses, and
        ' each one carries "(none)" as its receiver.
        Simulate("none")
        Dim responses As New List(Of String)
        Dim p As Poll = NewPoll(responses)
        p.SimulateResponse("AAAAA9", "B")
        Assert.Equal({"(none) AAAAA9 B"}, WaitFor(responses, 1))
        ' A handler that throws stops no later response.
        AddHandler p.Response, Sub(r, d, a)
                                   Throw New InvalidOperationException(d)
                               End Sub
        p.SimulateResponse("AAAAA8", "C")
        ' Waiting for the second response before simulating the third makes sure the throw has
        ' already happened.
        WaitFor(responses, 2)
        p.SimulateResponse("AAAAA7", "D")
        Assert.Equal({"(none) AAAAA9 B", "(none) AAAAA8 C", "(none) AAAAA7 D"}, WaitFor(responses, 3))
    End Sub

    <Fact>
    Public Sub HidReceiversReportThatPollingStartedAndEnded()
        Simulate("hid")
        Dim p As Poll = NewPoll()
        Try
            ' The HID collection is private, so reflection fetches it to call the first receiver's
            ' polling commands directly. Each command must report success.
            Dim devices As HIDDevices = GetType(Poll).GetField("_oHIDDevices", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p)
            Assert.True(devices(0).StartPolling())
            Assert.True(devices(0).StartCorrectPolling("12"))
            Assert.True(devices(0).EndPolling())
        Finally
            p.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub RefreshFindsTheReceiversAgainAndShutdownClosesThem()
        Simulate("ftdi-rf,hid")
        Dim responses As New List(Of String)
        Dim p As Poll = NewPoll(responses)
        Assert.Equal(2, p.ReceiverCount)
        ' Changing SIM_RECEIVERS alone is enough for Refresh to find a different set. The input
        ' and log files from Simulate stay in use.
        Environment.SetEnvironmentVariable("SIM_RECEIVERS", "ftdi-rf,ftdi-rf-legacy,hid,hid-legacy")
        p.Refresh()
        Assert.Equal({"FTR001", "FTL001", "HID001", "LEG001"}, Enumerable.Range(0, 4).Select(Function(i) p.ReceiverID(i)))
        p.StartPoll()
        ' Shutdown releases the Poll that GetInstance keeps, so the next call makes a new one.
        Dim instance As FieldInfo = GetType(Poll).GetField("_thisInstance", BindingFlags.NonPublic Or BindingFlags.Static)
        ' The singleton field is set to this Poll by reflection, because GetInstance would check
        ' the key. Shutdown then has a stored instance to release.
        instance.SetValue(Nothing, p)
        p.Shutdown()
        Assert.Null(instance.GetValue(Nothing))
        Press("AAAAA1 1")
        ' After Shutdown the receivers are closed, so the press gives no response within half a
        ' second.
        Assert.Empty(WaitFor(responses, 1, 500))
    End Sub

End Class
