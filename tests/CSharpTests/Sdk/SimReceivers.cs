/*
 * Links the SDK's HID receiver classes to simulated devices named in SIM_RECEIVERS, and adds a
 * polling wait and a close with a time limit. SimReceivers is the collection fixture: it sets the
 * device list, connects all three receivers in parallel and finds their simulated counterparts by
 * serial. On disposal it closes them and clears the environment.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using com.codeminders.hidapi;
using com.garbeno.responsecardsdk.@internal;
using Xunit;

namespace CSharpTests.Sdk
{
    /// <summary>Connects the SDK's receiver classes (behind the licence) to simulated receivers.</summary>
    internal static class Sim
    {
        internal static HidReceiver Connect(string serial)
        {
            // Picks the device whose path ends with ":" plus the serial; if none matches,
            // Array.Find returns null and open throws.
            HIDDeviceInfo info = Array.Find(HIDManager.getInstance().listDevices(), d => d.getPath().EndsWith(":" + serial));
            HIDDevice device = info.open();
            // The HID product id chooses the receiver class: 0xFEAF gives HidReceiver02, 2 gives
            // HidReceiver03, and any other id gives HidReceiver04.
            switch (info.getProduct_id())
            {
                case 0xFEAF: return new HidReceiver02(device);
                case 2: return new HidReceiver03(device);
                default: return new HidReceiver04(device);
            }
        }

        /// <summary>
        /// Checks the condition every 20 ms and fails the test through Assert once the deadline has
        /// passed with the condition still false.
        /// </summary>
        internal static void Until(Func<bool> condition, int millis = 5000)
        {
            DateTime end = DateTime.UtcNow.AddMilliseconds(millis);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < end, "timed out");
                Thread.Sleep(20);
            }
        }

        internal static void DropKeypadInput()
        {
            // Deletes the file named by KEYPAD_INPUT if the variable is set, then clears the
            // variable.
            string path = Environment.GetEnvironmentVariable("KEYPAD_INPUT");
            if (path != null) File.Delete(path);
            Environment.SetEnvironmentVariable("KEYPAD_INPUT", null);
        }

        /// <summary>Closing runs three shutdown stages; it must end, not hang.</summary>
        internal static void Close(params HidReceiver[] receivers)
        {
            // All receivers close in parallel under one shared ten-second limit.
            Assert.True(Task.WhenAll(Array.ConvertAll(receivers, r => Task.Run(() => r.close()))).Wait(10000), "close hangs");
        }
    }

    /// <summary>One receiver of each model, shared by the presentation and receiver tests.</summary>
    public sealed class SimReceivers : IDisposable
    {
        internal readonly HidReceiver R02, R03, R04;
        internal readonly SimulatedReceiver S02, S03, S04;

        public SimReceivers()
        {
            Environment.SetEnvironmentVariable("SIM_RECEIVERS", "RRRF-02:0A0B0C,RRRF-03:0D0E0F10,RRRF-04:11121314");
            Sim.DropKeypadInput();
            // Connections are opened on pool tasks at once, and Result blocks until each receiver
            // is ready.
            Task<HidReceiver>[] connecting = Array.ConvertAll(new[] { "0A0B0C", "0D0E0F10", "11121314" }, s => Task.Run(() => Sim.Connect(s)));
            R02 = connecting[0].Result;
            R03 = connecting[1].Result;
            R04 = connecting[2].Result;
            // The simulated counterparts are looked up by the same serials after connecting.
            S02 = SimulatedReceiver.Find("0A0B0C");
            S03 = SimulatedReceiver.Find("0D0E0F10");
            S04 = SimulatedReceiver.Find("11121314");
        }

        public void Dispose()
        {
            // Receivers are closed before the keypad input and device list are cleared.
            Sim.Close(R02, R03, R04);
            Sim.DropKeypadInput();
            Environment.SetEnvironmentVariable("SIM_RECEIVERS", null);
        }
    }

    [CollectionDefinition("simulated receivers")]
    public class SimReceiversCollection : ICollectionFixture<SimReceivers>
    {
    }
}
