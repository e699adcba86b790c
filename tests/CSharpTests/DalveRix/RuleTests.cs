using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DalveRix;
using Xunit;

namespace CSharpTests.DalveRixTests
{
    public class MultiPacketTests : ReceiverTest
    {
        public MultiPacketTests() : base("hid:PACK01") { }

        /// <summary>Header 00 00 (length, code), 16-byte packets 1..n numbered n / 100, n % 100, trailer FF FF with the sum at frame byte 14.</summary>
        private static string[] Message(int type, string text, int checksumDelta, bool skipFirst)
        {
            Func<string, byte[]> bytes = t => t.Select(c => (byte) c).ToArray();
            var lines = new List<string> { Raw("AB1234", type, new byte[] { 0, 0 }.Concat(bytes($"{text.Length:D4}CODE0001")).ToArray()) };
            for (int k = skipFirst ? 2 : 1; (k - 1) * 16 < text.Length; k++)
            {
                string part = text.Substring((k - 1) * 16, Math.Min(16, text.Length - (k - 1) * 16)).PadRight(16, '\0');
                lines.Add(Raw("AB1234", type, new byte[] { (byte) (k / 100), (byte) (k % 100) }.Concat(bytes(part)).ToArray()));
            }
            lines.Add(Raw("AB1234", type, 0xFF, 0xFF, 0, 0, 0, (byte) (text.Sum(c => c) + checksumDelta)));
            return lines.ToArray();
        }

        [Theory]
        [InlineData(0, false, "What is 6 times 7, roughly? CODE0001/0")]
        [InlineData(1, false, "/1")]
        [InlineData(0, true, "/1")]
        public void MessagesCarryTheirChecksumResult(int checksumDelta, bool skipFirst, string ending)
        {
            Device.SetReceiveMode("PACK01", HIDDevice.recvQuestionData);
            Device.StartPolling("PACK01");
            Press(Message(0x80, "What is 6 times 7, roughly?", checksumDelta, skipFirst));
            Assert.EndsWith(ending, Await("QuestionData", 1).Single());
        }

        [Fact]
        public void UserDataWithABadChecksumIsDroppedAndTransfersOfOverNinetyNinePacketsArrive()
        {
            Device.SetReceiveMode("PACK01", HIDDevice.recvUserData | HIDDevice.recvSingleDigitTestData);
            Device.StartPolling("PACK01");
            Press(Message(0x65, "Ann\tLee\tX", 1, false));
            // 1,608 characters: 101 packets.
            string room = new string('Y', 1600);
            Press(Message(0x65, "Bob\tRay\t" + room, 0, false));
            Assert.Equal(new[] { "UserData AB1234 Bob\tRay\t" + room + " /0" }, Await("UserData", 1));
            // A single data transfer of as many packets.
            Press(Message(0x74, "Test\tdata\t" + room, 0, false));
            Assert.Equal(new[] { "SingleDigitTestData AB1234 Test\tdata\t" + room + " CODE0001/0" }, Await("SingleDigitTestData", 1));
        }
    }

    public class LegacyTests : ReceiverTest
    {
        public LegacyTests() : base("hid-legacy:LEGC01") { }

        [Fact]
        public void LegacyTextArrivesWhilePollingAndSpansReports()
        {
            Press("AB1234 1");
            Assert.Empty(Await("Response", 0));
            Device.StartPolling("LEGC01");
            string answers = new string('A', 50) + "-----";
            // The first message's first report is shorter than the 13-byte head ($, id, channel,
            // count): it waits for the rest. The second spans two full-size reports.
            Press("AB1234 2", "AB1234 0x24 " + Hex("005"), "50AAAA 0x30 " + Hex(answers.Substring(4)), "AB1234 0x24 " + Hex("005050" + answers));
            Assert.Equal(new[] { "Response AB1234 2 /0" }, Await("Response", 1));
            string test = $"SingleDigitTestData AB1234 005 {answers}/0";
            Assert.Equal(new[] { test, test }, Await("SingleDigitTestData", 2));
        }
    }

    public class UnknownSerialTests : ReceiverTest
    {
        public UnknownSerialTests() : base("hid:KNOWN1") { }

        [Fact]
        public void AnUnknownSerialIsRefusedAndNothingIsSent()
        {
            int before = Sent.Length;
            Assert.Equal(1, Device.ConnectToHID("NOSUCH"));
            Assert.False(Device.StartPolling("NOSUCH") || Device.StartCorrectPolling("A".ToCharArray(), "NOSUCH") || Device.ModifyPolling("NOSUCH", 'k', true));
            Assert.Equal(0, Device.StopPolling("NOSUCH"));
            Device.SetRFChannel("NOSUCH", "05");
            Assert.Equal("", Device.GetRFChannel("NOSUCH") + Device.GetVersion("NOSUCH") + Device.GetSerialNumber("NOSUCH"));
            Thread.Sleep(200);
            Assert.Equal(before, Sent.Length);
        }
    }

    public class LicenceTests
    {
        [Fact]
        public void InitializeRefusesACheckValue()
        {
            HIDDevice device = new HIDDevice();
            Assert.Equal(0, device.Initialize("85EE46D056C2"));
            Assert.False(device.initialized);
        }
    }
}
