Imports RC_API_dotNet

''' <summary>
''' Lists the receivers, polls once and prints each response until Enter is pressed.
''' Usage: PollExample.exe "Company name" "licence key"
''' </summary>
Module Program

    ''' <summary>
    ''' Returns the exit code: 1 when GetInstance throws, 0 after polling ends.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim company As String = If(args.Length > 0, args(0), "Example Company")
        Dim key As String = If(args.Length > 1, args(1), "")
        Dim oPoll As Poll

        Try
            ' Any exception from GetInstance is printed as a refusal, and the program ends before
            ' any receiver is listed.
            oPoll = Poll.GetInstance(company, key)
        Catch ex As Exception
            Console.WriteLine("Refused: " & ex.Message)
            Return 1
        End Try

        ' With a ReceiverCount of 0 the loop body never runs.
        For i As Integer = 0 To oPoll.ReceiverCount - 1
            Console.WriteLine("Receiver {0}: {1}, {2} version {3}, channel {4}", i, oPoll.ReceiverID(i), oPoll.Type(i), oPoll.Version(i), oPoll.Channel(i))
        Next

        ' The handler is attached before StartPoll, so it is already in place when polling begins.
        AddHandler oPoll.Response, Sub(receiver, keypad, answer) Console.WriteLine("{0} {1} {2}", receiver, keypad, answer)
        oPoll.StartPoll(Poll.PollingModes.SingleResponse)
        Console.WriteLine("Polling; press Enter to end.")
        ' Blocks the main thread until Enter is pressed, while the handler prints responses.
        Console.ReadLine()
        oPoll.EndPoll()
        oPoll.Shutdown()
        Return 0
    End Function

End Module
