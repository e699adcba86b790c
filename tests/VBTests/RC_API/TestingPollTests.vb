Imports RC_API_dotNet
Imports Xunit
Imports QuestionType = RC_API_dotNet.TestingPoll.Test.QuestionType

''' <summary>
''' TestingPoll: tests and their question bytes, the testing set, and the test dialogue with a
''' keypad through a simulated HID receiver.
''' </summary>
Public Class TestingPollTests

    <Fact>
    Public Sub RefusesAWrongKey()
        ' The constructor checks the key and rejects this one. The other tests get their
        ' TestingPoll from NewTestingPoll, which skips the constructor.
        Assert.Equal("Invalid License", Assert.Throws(Of Exception)(Function() New TestingPoll("Company", "0123456789ABCDEF0123456789ABCDEF")).Message)
    End Sub

    <Fact>
    Public Sub SetQuestionBuildsEachTypesByteAndRefusesBadValues()
        Dim t As New TestingPoll.Test("Quiz", 8, "1")
        ' A new test with 8 questions starts as one 0xA0 byte per question plus a trailing zero,
        ' nine bytes in all.
        Assert.Equal({&HA0, &HA0, &HA0, &HA0, &HA0, &HA0, &HA0, &HA0, 0}, t.QuestionData.Select(Function(b) CInt(b)))
        ' Each call writes the byte at its index, and that byte depends on type, AnswerCount and
        ' ResponseCount together. For example, SingleNumeric with 4 answers gives 0x42, while
        ' SingleAlpha with 10 answers leaves 0xA0.
        t.SetQuestion(0, QuestionType.SingleNumeric, 4, 0)
        t.SetQuestion(1, QuestionType.TrueFalse, 0, 0)
        t.SetQuestion(2, QuestionType.ShortAnswer, 0, 0)
        t.SetQuestion(3, QuestionType.Numeric, 0, 0)
        t.SetQuestion(4, QuestionType.Essay, 0, 0)
        t.SetQuestion(5, QuestionType.MultiAlpha, 0, 5)
        t.SetQuestion(6, QuestionType.SingleAlpha, 10, 0)
        t.SetQuestion(7, QuestionType.MultiZero_Duplicates, 2, 0)
        Assert.Equal({&H42, &H23, &HF4, &HF5, &HF6, &H5C, &HA0, &H27, 0}, t.QuestionData.Select(Function(b) CInt(b)))
        ' Indices outside 0 to 7 raise IndexOutOfRangeException, not the message exceptions of the
        ' other checks.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() t.SetQuestion(-1, QuestionType.TrueFalse, 0, 0))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() t.SetQuestion(8, QuestionType.TrueFalse, 0, 0))
        ' 13 is passed as a raw number to reach a value outside the QuestionType members.
        Assert.Equal("Invalid Question Type", Assert.Throws(Of Exception)(Sub() t.SetQuestion(0, 13, 0, 0)).Message)
        Assert.Equal("Invalid AnswerCount value", Assert.Throws(Of Exception)(Sub() t.SetQuestion(0, QuestionType.SingleZero, 11, 4)).Message)
        Assert.Equal("Invalid ResponseCount value", Assert.Throws(Of Exception)(Sub() t.SetQuestion(0, QuestionType.MultiAlpha, 4, 1)).Message)
        ' Once bLocked is set, IsLocked reports it and SetQuestion refuses with "Test is locked".
        t.bLocked = True
        Assert.True(t.IsLocked)
        Assert.Equal("Test is locked", Assert.Throws(Of Exception)(Sub() t.SetQuestion(0, QuestionType.TrueFalse, 0, 0)).Message)
    End Sub

    <Fact>
    Public Sub StartTestingAddTestAndEndTesting()
        ' No receivers are simulated, so only the bookkeeping of the test set is exercised here.
        Simulate("none")
        Dim tp As TestingPoll = NewTestingPoll()
        Dim a As New TestingPoll.Test("A", 2, "07"), b As New TestingPoll.Test("B", 2, "7")
        ' AddTest returns False before testing starts.
        Assert.False(tp.AddTest(a))
        ' A set holding only Nothing is refused. Nothing beside real tests does not stop the start
        ' on the line after.
        Assert.False(tp.StartTesting({Nothing}, TestingPoll.StudentIDEntry.Ignore, TestingPoll.ResultDisplay.NoResults))
        Assert.False(tp.IsTesting)
        Assert.True(tp.StartTesting({a, b, Nothing}, TestingPoll.StudentIDEntry.Ignore, TestingPoll.ResultDisplay.NoResults))
        Assert.True(tp.IsTesting)
        ' A second StartTesting while testing throws rather than returning False.
        Assert.Equal("Already Testing", Assert.Throws(Of Exception)(Function() tp.StartTesting({a}, TestingPoll.StudentIDEntry.Ignore, TestingPoll.ResultDisplay.NoResults)).Message)
        ' While testing, a test already in the set is refused, and a new one is taken.
        Assert.False(tp.AddTest(b))
        Assert.True(tp.AddTest(New TestingPoll.Test("C", 2, "a8")))
        tp.EndTesting()
        Assert.False(tp.IsTesting)
    End Sub

    ''' <summary>
    ''' A 36-byte test frame to keypad Id as SIM_SENT shows it: 02 'T' id opcode payload 03,
    ''' the payload filled with Pad.
    ''' </summary>
    Private Shared Function ToKeypad(ByVal Id As String, ByVal Payload As String, Optional ByVal Pad As Char = ChrW(0)) As String
        ' With a six-character id the frame is 1 + 1 + 6 + 27 + 1 = 36 bytes. Opcode and payload
        ' are padded together to 27 characters, and the whole frame is returned as hex text, as
        ' the log holds it.
        Return Hex(ChrW(2) & "T" & Id & Payload.PadRight(27, Pad) & ChrW(3))
    End Function

    <Fact>
    Public Sub AnswersEachWakeupActionWithItsStartFrame()
        Simulate("hid:TST001")
        Dim events As New List(Of String)
        Dim tp As TestingPoll = NewTestingPoll()
        ' The keypad id from its sixth character on becomes the action, so KP0000 to KP0003 choose
        ' actions 0 to 3 in turn.
        AddHandler tp.DeviceWakeup, Sub(r As String, d As String, i As Integer, v As String, l As String, ByRef action As TestingPoll.WakeupAction)
                                        Add(events, r, d, i, v, l)
                                        action = Val(d.Substring(5))
                                    End Sub
        tp.StartTesting({New TestingPoll.Test("Quiz", 3, "7")}, TestingPoll.StudentIDEntry.Prompt, TestingPoll.ResultDisplay.Show)
        For k As Integer = 0 To 3
            Press("KP000" & k & " 0x81 F1 00 " & Hex("  000005007ENG", " "))
        Next
        ' The comparison is ordered because the single receiver plays the four lines one after
        ' another.
        Assert.Equal(Enumerable.Range(0, 4).Select(Function(k) "TST001|KP000" & k & "|6|007|ENG"), WaitFor(events, 4))
        ' A fixed pause lets the start frames, sent once the handlers return, reach the log before
        ' it is read.
        Threading.Thread.Sleep(300)
        ' Resume and Resend both send Resend (&H40), StartNew &H80, Ineligible &HC0; the start
        ' frame carries the student-ID and results modes ((1 * &H10 + 1) << 2) and the position.
        For Each k In {0, 1, 2, 3}
            ' These frames are padded with spaces, not the default zeros.
            Assert.Contains(ToKeypad("KP000" & k, ChrW(&HF1) & ChrW({&H40, &H40, &H80, &HC0}(k)) & ChrW(&H44) & "000006", " "c), Sent())
        Next
    End Sub

    <Fact>
    Public Sub LeadsTheTestDialogueWithAKeypad()
        Simulate("hid:TST002")
        Dim events As New List(Of String)
        Dim tp As TestingPoll = NewTestingPoll()
        ' Every wakeup is answered with StartNew, so the keypad goes straight into the dialogue
        ' below.
        AddHandler tp.DeviceWakeup, Sub(r As String, d As String, i As Integer, v As String, l As String, ByRef action As TestingPoll.WakeupAction) action = TestingPoll.WakeupAction.StartNew
        AddHandler tp.TestVersionSet, Sub(r, d, v) Add(events, "version", r, d, v)
        ' The user id is recorded as sent, trailing spaces included.
        AddHandler tp.UserIDCheck, Sub(r As String, d As String, u As String, ByRef accept As Boolean) Add(events, "user", r, d, u)
        AddHandler tp.TestStarted, Sub(r, d) Add(events, "started", r, d)
        AddHandler tp.TestResponse, Sub(r, d, q, a) Add(events, "response", r, d, q, a)
        AddHandler tp.TestSent, Sub(r, d, answers) Add(events, "sent", r, d, String.Join(",", answers))
        ' The two lines set here come back in the F6 frame checked last.
        AddHandler tp.FinalResponseRequest, Sub(r As String, d As String, ByRef top As String, ByRef bottom As String)
                                                Add(events, "final", r, d)
                                                top = "Score 3/3"
                                                bottom = "Thanks"
                                            End Sub
        Dim quiz As New TestingPoll.Test("Quiz", 3, "7")
        ' Only question 0 is set. TrueFalse gives 0x23, which reappears in the question block
        ' frame followed by 0xA0 for the two unset questions.
        quiz.SetQuestion(0, QuestionType.TrueFalse, 0, 0)
        tp.StartTesting({quiz}, TestingPoll.StudentIDEntry.Prompt, TestingPoll.ResultDisplay.Show)
        ' The lines play one whole dialogue in sequence. The three 0x76 lines together yield a
        ' single TestSent whose answers A, B and C are split at the 0x1C characters.
        Press("KP0001 0x81 F1 00 " & Hex("  000000007ENG", " "),
              "KP0001 0x81 F2 00 " & Hex("007", " "),
              "KP0001 0x81 F3 00 " & Hex("STUDENT42       ", " "),
              "KP0001 0x81 F4",
              "KP0001 0x81 F5",
              "KP0001 0x87 00 00 00",
              "KP0001 0x82 01 02 " & Hex("B".PadRight(16), " "),
              "KP0001 0x76 00 00 " & Hex("0005CODE01", " "),
              "KP0001 0x76 00 01 " & Hex("A" & ChrW(&H1C) & "B" & ChrW(&H1C) & "C", " "),
              "KP0001 0x76 FF FF 00 00 00 FE",
              "KP0001 0x81 F6")
        ' The events are sorted because only the set of six is checked, not their order.
        Assert.Equal({"final|TST002|KP0001", "response|TST002|KP0001|2|B", "sent|TST002|KP0001|A,B,C", "started|TST002|KP0001",
                      "user|TST002|KP0001|STUDENT42       ", "version|TST002|KP0001|7"}, WaitFor(events, 6).OrderBy(Function(e) e))
        ' The pause lets the reply frames reach the log before it is read.
        Threading.Thread.Sleep(300)
        Dim frames As String = Sent()
        ' Version accepted (&H40) with the version prompt (&H20) and 3 questions; the user id
        ' accepted; the test info and description; question block 0; the results lines.
        Assert.Contains(ToKeypad("KP0001", ChrW(&HF2) & ChrW(&H40) & ChrW(&H64) & "003"), frames)
        Assert.Contains(ToKeypad("KP0001", ChrW(&HF3) & ChrW(&H40) & ChrW(&H44) & "003"), frames)
        Assert.Contains(ToKeypad("KP0001", ChrW(&HF4) & ChrW(&H80) & ChrW(&H44) & "003"), frames)
        Assert.Contains(ToKeypad("KP0001", ChrW(&HF5) & ChrW(&H80) & ChrW(&H44) & "Quiz"), frames)
        Assert.Contains(ToKeypad("KP0001", ChrW(&H87) & ChrW(&H80) & ChrW(&H23) & ChrW(&HA0) & ChrW(&HA0)), frames)
        ' The top line is zero-padded to 16 characters, and the bottom line follows it.
        Assert.Contains(ToKeypad("KP0001", ChrW(&HF6) & "Score 3/3".PadRight(16, ChrW(0)) & "Thanks"), frames)
    End Sub

End Class
