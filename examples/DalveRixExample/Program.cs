// Example: check the licence value, find the USB receivers, poll them and print each keypad
// response as it arrives.
//   mono DalveRixExample.exe [check value] [seconds]
using System;
using System.Threading;
using DalveRix;

internal static class Program
{
    private static int Main(string[] args)
    {
        string checkValue = args.Length > 0 ? args[0] : "YOUR_CHECK_VALUE";
        int seconds = args.Length > 1 ? int.Parse(args[1]) : 30;

        HIDDevice device = new HIDDevice();
        if (device.Initialize(checkValue) != 1)
        {
            // As RC_API_dotNet's HIDDevices does, a refused check value ends here.
            Console.WriteLine("The check value was refused.");
            return 1;
        }

        device.Response += (sender, e) => Console.WriteLine(e.SerialNumber + " keypad " + e.DeviceId + ": " + e.Response);
        device.AlphaData += (sender, e) => Console.WriteLine(e.SerialNumber + " keypad " + e.DeviceId + ": " + e.Response.Trim());

        int count = device.Enumerate();
        Console.WriteLine(count + " receiver(s) found.");
        for (int i = 0; i < count; i++)
        {
            string serial = device.AvailableDevices(i);
            if (device.ConnectToHID(serial) != 0)
            {
                continue;
            }
            Console.WriteLine(serial + ": " + device.GetType(serial) + ", version " + device.GetVersion(serial) + ", channel " + device.GetRFChannel(serial));
            device.SetReceiveMode(serial, HIDDevice.recvKeyData | HIDDevice.recvAlphaData);
            device.StartPolling(serial);
        }

        Console.WriteLine("Polling for " + seconds + " s.");
        Thread.Sleep(seconds * 1000);
        for (int i = 0; i < count; i++)
        {
            device.StopPolling(device.AvailableDevices(i));
        }
        device.Dispose();
        return 0;
    }
}
