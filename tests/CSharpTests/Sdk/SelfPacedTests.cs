/*
 * Runs one whole self-paced session on the simulated RRRF-04, with the test class acting as both
 * the listener and the question list. The test feeds keypad frames into the simulated receiver
 * with Hand and reads the SDK's replies from the frames it has written. Listener callbacks push
 * strings into a blocking queue, and Next takes them out in order. The session must follow its
 * order: start logins, then login, version, user id, messages, question count and description.
 * After that it starts questions, sends the question block and answers, then the final send and
 * final message, and ends by stopping both phases.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Text;
using com.codeminders.hidapi;
using com.garbeno.responsecardsdk;
using com.garbeno.responsecardsdk.question;
using com.garbeno.responsecardsdk.selfpaced;
using Xunit;

namespace CSharpTests.Sdk
{
    [Collection("simulated receivers")]
    public class SelfPacedTests : SelfPacedListener, QuestionList
    {
        private const string Keypad = "K00009";
        private readonly SimReceivers sim;
        /// <summary>
        /// Callbacks arrive on SDK threads, and the blocking queue lets the test thread wait for
        /// each one in turn.
        /// </summary>
        private readonly BlockingCollection<string> events = new BlockingCollection<string>();

        public SelfPacedTests(SimReceivers sim)
        {
            this.sim = sim;
        }

        public void participantMessageReceivedEvent(Device d, string str) { events.Add("message " + str); }
        public void presenterCardCommandReceivedEvent(Device d, PresenterCardCommand pcc) { events.Add("card " + pcc.name()); }
        public void responseReceivedEvent(Response r) { events.Add("response " + r.getDevice().getId() + " " + r.getQuestionIndex() + " " + r.getResponse()); }
        public DisplayMessage getFinalMessage(Device d) { return new DisplayMessage("Thank you", "Bye"); }
        public DisplayMessage getInitialMessage(Device d) { return new DisplayMessage("Welcome", "Press a key"); }
        public void loginCancelledEvent(Device d) { events.Add("cancelled " + d.getId()); }
        public void startingQuestionsEvent(Device d) { events.Add("starting " + d.getId()); }
        public void waitingToStartEvent(Device d) { events.Add("waiting " + d.getId()); }
        public QuestionList getQuestionList(Device d) { return this; }
        public string getDescription() { return "Quiz one"; }

        /// <summary>
        /// The order of this list sets the question indexes 0, 1 and 2 that response events report.
        /// </summary>
        public java.util.List getQuestions()
        {
            java.util.ArrayList questions = new java.util.ArrayList();
            questions.add(new SingleResponseMultipleChoice(MultipleChoiceType.ALPHA, 4));
            questions.add(new MultipleResponseMultipleChoice(MultipleChoiceType.ALPHA, false));
            questions.add(new Essay());
            return questions;
        }

        public void finalSendEvent(Device d, java.util.List responses)
        {
            events.Add("final " + d.getId() + " " + string.Join("|", Enumerable.Range(0, responses.size()).Select(i => ((Response)responses.get(i)).getResponse())));
        }

        public SelfPacedMode loginInitiatedEvent(Device d)
        {
            events.Add("login " + d.getId() + " " + d.getBatteryLevel() + " " + d.getSoftwareVersion() + " " + d.getLanguage());
            return SelfPacedMode.NEW;
        }

        public string selfPacedTokenEvent(Device d, string token)
        {
            events.Add("token " + token);
            // The reply frame carries this token as "000043", padded to six digits.
            return "43";
        }

        /// <summary>
        /// Only participant "BOB" and version "V2" are accepted, which the accepted and refused
        /// replies below rely on.
        /// </summary>
        public bool isValidParticipant(Device d, Participant p) { return p.getId() == "BOB"; }
        public bool isValidVersion(Device d, string version) { return version == "V2"; }

        private string Next()
        {
            Assert.True(events.TryTake(out string next, 5000), "no event");
            return next;
        }

        private static byte[] Payload(byte command, string text)
        {
            // Gives 18 bytes: the command at 0, a space at 1 unless overwritten, and the text from
            // index 2, padded with spaces. Longer text makes a longer array.
            byte[] payload = Encoding.ASCII.GetBytes(("  " + text).PadRight(18));
            payload[0] = command;
            return payload;
        }

        /// <summary>Hands the keypad's frames to the receiver and returns the 'T' reply the SDK writes for code.</summary>
        private byte[] Ask(byte code, params byte[][] frames)
        {
            // Only frames written after this count are searched, so a reply from an earlier step
            // with the same code cannot match.
            int before = sim.S04.Written().Length;
            sim.S04.Hand(frames);
            byte[] reply = null;
            // The lambda stores the match in reply as a side effect, and the wait ends once a
            // 38-byte frame with 'T' at index 3 and the code at index 10 has been written.
            Sim.Until(() => (reply = sim.S04.Written().Skip(before).LastOrDefault(f => f.Length == 38 && f[3] == 'T' && f[10] == code)) != null);
            return reply;
        }

        private static string Text(byte[] reply, int from, int length)
        {
            return Encoding.ASCII.GetString(reply, from, length);
        }

        [Fact]
        public void SelfPacedSessionRunsFromLoginToFinalSend()
        {
            java.util.ArrayList receivers = new java.util.ArrayList();
            receivers.add(sim.R04);
            SelfPaced selfPaced = new SelfPaced();
            selfPaced.setSelfPacedSetting(new SelfPacedSettingBuilder().setSelfPacedListener(this).setReceivers(receivers)
                .setDisplayInitialMessage(true).setDisplayVersionPrompt(true).setDisplayUserIdPrompt(UserIdPromptMode.ON)
                .setDisplayFinalMessage(FinalMessageMode.ON_WITH_PROMPT).build());
            selfPaced.startLogins();
            Sim.Until(() => sim.S04.IsModeOn(0x76));

            byte[] login = Payload(0xF1, "");
            // 0x0E10 is 3600 mV, which the login event reports as battery level 3.6.
            new byte[] { 0x10, 0x0E }.CopyTo(login, 2); // battery 0x0E10 mV, low byte first
            Encoding.ASCII.GetBytes("000042").CopyTo(login, 4);
            // The three version bytes are reported as "1.2.3", and the six digits at 4 arrive in
            // the token event as "000042".
            new byte[] { 1, 2, 3 }.CopyTo(login, 10);
            Encoding.ASCII.GetBytes("ENG").CopyTo(login, 13);
            byte[] reply = Ask(0xF1, SimulatedReceiver.Frame(0x81, Keypad, login));
            Assert.Equal(new[] { "login K00009 3.6 1.2.3 ENG", "token 000042" }, new[] { Next(), Next() });
            // NEW with alphanumeric version and user id; initial message, final message with prompt, version and blank user id prompts
            Assert.Equal(new byte[] { 0xA4, 0xBA }, reply.Skip(11).Take(2));
            Assert.Equal("000043", Text(reply, 13, 6));

            // The reply for the accepted version differs from the refused user id only by bit 0x40
            // in byte 11.
            Assert.Equal(0x24 | 0x40, Ask(0xF2, SimulatedReceiver.Frame(0x81, Keypad, Payload(0xF2, "V2")))[11]); // accepted
            Assert.Equal(0x24, Ask(0xF3, SimulatedReceiver.Frame(0x81, Keypad, Payload(0xF3, "MALLORY")))[11]); // refused
            // The initial reply puts the constructor's second string in the first 16 characters
            // and its first string in the last 10. The final reply at the end has the first string
            // first.
            Assert.Equal("Press a key     Welcome   ", Text(Ask(0xF7, SimulatedReceiver.Frame(0x81, Keypad, Payload(0xF7, ""))), 11, 26));
            // "003" is the number of questions in getQuestions.
            Assert.Equal("003", Text(Ask(0xF4, SimulatedReceiver.Frame(0x81, Keypad, Payload(0xF4, ""))), 13, 3));
            Assert.Equal("Quiz one".PadRight(24), Text(Ask(0xF5, SimulatedReceiver.Frame(0x81, Keypad, Payload(0xF5, ""))), 13, 24));
            // This frame gets no 'T' reply; it only triggers waitingToStartEvent.
            sim.S04.Hand(SimulatedReceiver.Frame(0x81, Keypad, Payload(0xE1, "")));
            Assert.Equal("waiting K00009", Next());

            selfPaced.startQuestions();
            Sim.Until(() => sim.S04.IsModeOn(0x82));
            sim.S04.Hand(SimulatedReceiver.Frame(0x81, Keypad, Payload(0xE3, "")));
            Assert.Equal("starting K00009", Next());
            byte[] range = Payload(0x20, "");
            range[2] = 0x80; // first block of 25 questions
            byte[] block = Ask(0x87, SimulatedReceiver.Frame(0x87, Keypad, range));
            Assert.Equal(new byte[] { 0x80, 0x40, 0x2C, 0xF6 }, block.Skip(11).Take(4)); // block 0: 4-choice alpha, 2-response alpha, essay

            byte[] answer = Payload(0x20, "13");
            // Question 2 on the wire is reported as index 1 in the response event, and its keys
            // "13" become "A,C".
            answer[1] = 2; // question 2
            sim.S04.Hand(SimulatedReceiver.Frame(0x82, Keypad, answer));
            Assert.Equal("response K00009 1 A,C", Next());
            string essay = "Water boils at a hundred degrees";
            sim.S04.Hand(SimulatedReceiver.MultiPart(0x82, Keypad, Encoding.ASCII.GetBytes(essay), true, 3));
            // The essay is spread over several multi-part frames and arrives as a single response
            // with index 2.
            Assert.Equal("response K00009 2 " + essay, Next());

            // The answers are separated by 0x1C. In the final event, key "2" for the four-choice
            // alpha question becomes "B".
            string answers = "2\u001c13\u001c" + essay;
            Assert.Equal(1, Ask(0x76, SimulatedReceiver.MultiPart(0x76, Keypad, Encoding.ASCII.GetBytes(answers), true))[11]);
            Assert.Equal("final K00009 B|A,C|" + essay, Next());
            Assert.Equal("Thank you       Bye       ", Text(Ask(0xF6, SimulatedReceiver.Frame(0x81, Keypad, Payload(0xF6, ""))), 11, 26));
            sim.S04.Hand(SimulatedReceiver.Frame(0x81, Keypad, Payload(0xE2, "")));
            Assert.Equal("cancelled K00009", Next());

            selfPaced.stopQuestions();
            selfPaced.stopLogins();
            // Stopping both phases must turn off both modes the session turned on.
            Sim.Until(() => !sim.S04.IsModeOn(0x82) && !sim.S04.IsModeOn(0x76));
        }
    }
}
