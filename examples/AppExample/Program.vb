''' <summary>
''' Starts App's Poller on the database, prints the device count after Init and on each
''' DeviceAdded and DeviceRemoved, and a line per ResponseReceived, then ends after Destroy.
''' Usage: AppExample.exe [database address, 127.0.0.1] [seconds, 5]
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim address As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim seconds As Integer = If(args.Length > 1, CInt(args(1)), 5)
        Dim oPoller As New Poller()

        oPoller.DeviceAdded = Sub() Console.WriteLine("Devices: {0}", oPoller.NumDevices)
        oPoller.DeviceRemoved = Sub() Console.WriteLine("Devices: {0}", oPoller.NumDevices)
        oPoller.ResponseReceived = Sub() Console.WriteLine("Response received")
        oPoller.Init(address)
        Console.WriteLine("Devices: {0}", oPoller.NumDevices)
        Threading.Thread.Sleep(seconds * 1000)
        oPoller.Destroy()
        Console.WriteLine("Destroyed.")
    End Sub

End Module
