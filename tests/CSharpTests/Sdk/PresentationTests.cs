using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using com.codeminders.hidapi;
using com.garbeno.responsecardsdk;
using com.garbeno.responsecardsdk.@internal;
using com.garbeno.responsecardsdk.presentation;
using com.garbeno.responsecardsdk.question;
using Xunit;

namespace CSharpTests.Sdk
{
    [Collection("simulated receivers")]
    public class PresentationTests : PresentationListener
    {
        private readonly SimReceivers sim;
        private readonly BlockingCollection<string> events = new BlockingCollection<string>();

        public PresentationTests(SimReceivers sim)
        {
            this.sim = sim;
        }

        public void participantMessageReceivedEvent(Device d, string message)
        {
            events.Add("message " + d.getId() + " " + message);
        }

        public bool isValidParticipantLogin(Device d, Participant p)
        {
            events.Add("login " + d.getId() + " " + p.getId());
            return p.getId() == "ALICE";
        }

        public void presenterCardCommandReceivedEvent(Device d, PresenterCardCommand command)
        {
            events.Add("card " + d.getId() + " " + command.name());
        }

        public void responseReceivedEvent(Response r)
        {
            events.Add("response " + r.getDevice().getId() + " " + r.getParticipant()?.getId() + " " + r.getResponse());
        }

        private string[] Next(int count)
        {
            string[] next = new string[count];
            for (int i = 0; i < count; i++)
            {
                Assert.True(events.TryTake(out next[i], 5000), "no event");
            }
            Array.Sort(next, StringComparer.Ordinal);
            return next;
        }

        private Presentation Present(HidReceiver receiver, Question question)
        {
            java.util.ArrayList receivers = new java.util.ArrayList();
            receivers.add(receiver);
            Presentation presentation = new Presentation();
            presentation.setPresentationSetting(new PresentationSettingBuilder().setPresentationListener(this).setReceivers(receivers).build());
            presentation.setQuestion(question);
            return presentation;
        }

        /// <summary>Starts or stops, and waits until the receiver has the question's modes on or off.</summary>
        private static void Run(Presentation presentation, SimulatedReceiver receiver, bool start)
        {
            if (start) presentation.start(); else presentation.stop();
            Sim.Until(() => presentation.getQuestion().getModes().All(m => receiver.IsModeOn(m) == start));
        }

        /// <summary>A fresh KEYPAD_INPUT file with these lines, in place of the last one.</summary>
        internal static string Keypads(params string[] lines)
        {
            Sim.DropKeypadInput();
            string path = Path.GetTempFileName();
            File.WriteAllLines(path, lines);
            Environment.SetEnvironmentVariable("KEYPAD_INPUT", path);
            return path;
        }

        private static Question Make(string kind)
        {
            switch (kind)
            {
                case "alpha": return new SingleResponseMultipleChoice(MultipleChoiceType.ALPHA, 4);
                case "numeric": return new SingleResponseMultipleChoice(MultipleChoiceType.NUMERIC, 10);
                case "zero-based": return new SingleResponseMultipleChoice(MultipleChoiceType.NUMERIC_ZERO_BASED, 10);
                case "multiple": return new MultipleResponseMultipleChoice(MultipleChoiceType.ALPHA, false);
                case "duplicates": return new MultipleResponseMultipleChoice(MultipleChoiceType.NUMERIC_ZERO_BASED, true);
                case "true/false": return new TrueFalse();
                case "number": return new Numeric();
                case "short answer": return new ShortAnswer();
                default: return new Essay();
            }
        }

        [Theory]
        [InlineData("RRRF-04", "alpha", "2", "B")]
        [InlineData("RRRF-02", "alpha", "4", "D")]
        [InlineData("RRRF-04", "numeric", "0", "10")]
        [InlineData("RRRF-04", "zero-based", "0", "0")]
        [InlineData("RRRF-04", "multiple", "13", "A,C")]
        [InlineData("RRRF-04", "duplicates", "003", "0,0,3")]
        [InlineData("RRRF-04", "true/false", "2", "2")]
        [InlineData("RRRF-04", "number", "3.14", "3.14")]
        [InlineData("RRRF-04", "short answer", "blue sky", "blue sky")]
        [InlineData("RRRF-04", "essay", "The quick brown fox jumps over the lazy dog", "The quick brown fox jumps over the lazy dog")]
        [InlineData("RRRF-02", "essay", "The quick brown fox jumps over the lazy dog", "The quick brown fox jumps over the lazy dog")]
        public void KeypadAnswerArrivesWithTheLabelOfItsQuestionType(string model, string kind, string key, string label)
        {
            HidReceiver receiver = model == "RRRF-02" ? sim.R02 : sim.R04;
            Question question = Make(kind);
            SimulatedReceiver simulated = model == "RRRF-02" ? sim.S02 : sim.S04;
            Presentation presentation = Present(receiver, question);
            Run(presentation, simulated, true);
            Keypads("@" + simulated.Serial + " K00001 " + key);
            Assert.Equal("response K00001  " + label, Next(1)[0]);
            Run(presentation, simulated, false);
        }

        [Fact]
        public void ParticipantMessagesAndPresenterCardReachTheListenerOnlyWhileEnabled()
        {
            Presentation presentation = Present(sim.R04, new TrueFalse());
            presentation.enableParticipantMessages();
            presentation.enablePresenterCard();
            Sim.Until(() => sim.S04.IsModeOn(0x80) && sim.S04.IsModeOn(0x70));
            Keypads("@11121314 K00002 ?", "@11121314 K00003 Louder please", "@11121314 K00004 0x70 " + string.Concat(Enumerable.Repeat("20", 17)) + "36");
            Assert.Equal(new[] { "card K00004 FORWARD", "message K00002 ?", "message K00003 Louder please" }, Next(3));

            presentation.disableParticipantMessages();
            presentation.disablePresenterCard();
            Sim.Until(() => !sim.S04.IsModeOn(0x80) && !sim.S04.IsModeOn(0x70));
            sim.S04.Hand(SimulatedReceiver.Frame(0x71, "K00002", (byte)'?'));
            Assert.False(events.TryTake(out _, 500));
        }

        [Fact]
        public void ParticipantLoginsAreDecidedByTheListener()
        {
            Presentation presentation = Present(sim.R04, Make("alpha"));
            Run(presentation, sim.S04, true);
            presentation.enableRequireParticipantLogins();
            Sim.Until(() => sim.S04.SessionId != null);
            string keypads = Keypads("@11121314 K00005 ALICE", "@11121314 K00006 MALLORY");
            Assert.Equal(new[] { "login K00005 ALICE", "login K00006 MALLORY" }, Next(2));
            Sim.Until(() => sim.S04.IsLoggedIn("K00005"));
            File.AppendAllText(keypads, "@11121314 K00005 2\n");
            Assert.Equal("response K00005 ALICE B", Next(1)[0]);
            Assert.False(sim.S04.IsLoggedIn("K00006"));
            presentation.disableRequireParticipantLogins();
            Sim.Until(() => sim.S04.SessionId == null);
            Run(presentation, sim.S04, false);
        }

        [Fact]
        public void LoginsNeedAModelAndFirmwareThatHaveThem()
        {
            foreach (HidReceiver receiver in new[] { sim.R02, sim.R03 }) // RRRF-02; firmware 0.3.3 is below 0.3.4
            {
                Presentation presentation = Present(receiver, Make("alpha"));
                Assert.False(presentation.isRequireParticipantLoginsSupported());
                Assert.Throws<ParticipantLoginsNotSupportedException>(() => presentation.enableRequireParticipantLogins());
            }
            Assert.True(Present(sim.R04, Make("alpha")).isRequireParticipantLoginsSupported());
            // A later firmware with a two-digit part has logins and the channel check too.
            sim.R03.setFirmwareVersion("0.10.0");
            try
            {
                Assert.True(Present(sim.R03, Make("alpha")).isRequireParticipantLoginsSupported());
                Assert.True(sim.R03.isChannelInUseSupported());
            }
            finally
            {
                sim.R03.setFirmwareVersion("0.3.3");
            }
        }

        [Fact]
        public void AMultipleResponseWithNoMultipleChoiceQuestionIsDiscarded()
        {
            ReadMessageParser04 parser = new ReadMessageParser04(sim.R04, null);
            byte[] frame = SimulatedReceiver.Frame(0x6D, "K00007", 0, 0, (byte)'1', (byte)'3', (byte)' ');
            foreach (Question question in new[] { Make("essay"), Make("alpha") })
            {
                Presentation presentation = Present(sim.R04, question);
                Run(presentation, sim.S04, true);
                Assert.Null(parser.getPresentationMultiResponse(frame));
                Run(presentation, sim.S04, false);
            }
        }
    }
}
