using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using DalveRix;

namespace CSharpTests.DalveRixTests
{
    /// <summary>
    /// One test's simulated receivers (stubs/win32): fresh KEYPAD_INPUT and SIM_SENT files, the
    /// receivers found and connected behind the licence check, every HIDDevice event recorded.
    /// </summary>
    public abstract class ReceiverTest : IDisposable
    {
        protected readonly HIDDevice Device = new HIDDevice();
        protected readonly List<string> Events = new List<string>();
        private readonly string input = Path.GetTempFileName();
        private readonly string sent = Path.GetTempFileName();

        protected ReceiverTest(string receivers)
        {
            Environment.SetEnvironmentVariable("SIM_RECEIVERS", receivers);
            Environment.SetEnvironmentVariable("KEYPAD_INPUT", input);
            Environment.SetEnvironmentVariable("SIM_SENT", sent);
            Device.Response += (s, e) => Add("Response", e);
            Device.AlphaData += (s, e) => Add("AlphaData", e);
            Device.MultiDigitData += (s, e) => Add("MultiDigitData", e);
            Device.QuestionData += (s, e) => Add("QuestionData", e);
            Device.UserData += (s, e) => Add("UserData", e);
            Device.IDData += (s, e) => Add("IDData", e);
            Device.SingleDigitTestData += (s, e) => Add("SingleDigitTestData", e);
            Device.MultiDigitTestData += (s, e) => Add("MultiDigitTestData", e);
            Device.NXTTestMessage += (s, e) => Add("NXTTestMessage", e);
            Device.NXTTestBlock += (s, e) => Add("NXTTestBlock", e);
            Device.NXTTestResponse += (s, e) => Add("NXTTestResponse", e);
            Device.NXTTestSend += (s, e) => Add("NXTTestSend", e);
            Device.GarbageData += (s, data) => Add("GarbageData " + Hex(data));
            Device.HeartBeat += (error, serial) => Add("HeartBeat " + serial);
            Device.Enumerate();
            for (int i = 0; Device.AvailableDevices(i) != ""; i++)
            {
                Device.ConnectToHID(Device.AvailableDevices(i));
            }
        }

        private void Add(string line)
        {
            lock (Events)
            {
                Events.Add(line);
            }
        }

        private void Add(string name, HIDResponseEventArgs e) => Add($"{name} {e.DeviceId} {e.Response.Trim()} {e.Code}/{e.Status}");

        private void Add(string name, NXTTestResponseEventArgs e) => Add($"{name} {e.DeviceId} {e.SubCommand:X2} {e.Status} {Hex(e.Data)}");

        protected static string Hex(params byte[] bytes) => string.Concat(bytes.Select(b => b.ToString("X2")));

        protected static string Hex(string text) => Hex(text.Select(c => (byte) c).ToArray());

        /// <summary>Keypad presses, as lines of the KEYPAD_INPUT file.</summary>
        protected void Press(params string[] lines) => File.AppendAllLines(input, lines);

        /// <summary>A raw frame line: type byte and the payload from frame byte 9.</summary>
        protected static string Raw(string id, int type, params byte[] payload) => $"{id} 0x{type:X2} {Hex(payload)}";

        /// <summary>The frames the host wrote, as "serial hex".</summary>
        protected string[] Sent => File.ReadAllLines(sent);

        protected static bool WaitFor(Func<bool> done)
        {
            for (int i = 0; i < 300 && !done(); i++)
            {
                Thread.Sleep(10);
            }
            return done();
        }

        /// <summary>Waits for the events to arrive and returns those starting with prefix.</summary>
        protected string[] Await(string prefix, int count)
        {
            Func<string[]> matching = () => { lock (Events) { return Events.Where(e => e.StartsWith(prefix)).ToArray(); } };
            WaitFor(() => matching().Length >= count);
            Thread.Sleep(count == 0 ? 300 : 0);
            return matching();
        }

        public void Dispose()
        {
            Device.Clear();
            File.Delete(input);
            File.Delete(sent);
        }
    }
}
