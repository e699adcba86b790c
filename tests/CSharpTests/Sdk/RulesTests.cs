/*
 * Checks SDK rules that need no receiver: rebuilding a multi-part participant message from keypad
 * frames, labelling answers by question type, reading self-paced answers and rejecting a bad
 * licence. Frame and Payload build raw 29-byte frames by hand. The message theory then varies one
 * thing at a time, such as a repeated block, a missing block or a wrong checksum, and compares the
 * parsed text.
 */
using System;
using System.Text;
using com.garbeno.responsecardsdk;
using com.garbeno.responsecardsdk.@internal;
using com.garbeno.responsecardsdk.question;
using com.garbeno.responsecardsdk.receiver;
using Xunit;

namespace CSharpTests.Sdk
{
    /// <summary>The rules the jobs rest on: multi-part messages, answer labels, the licence date.</summary>
    public class RulesTests
    {
        /// <summary>A 29-byte keypad frame: type, keypad id at 4..9, block number at 10..11, payload at 12..27.</summary>
        private static byte[] Frame(byte type, int block, byte[] payload)
        {
            // Bytes 1 and 28 hold the fixed 0x02 and 0x03 around the frame, and every frame
            // carries the keypad id "000123".
            byte[] frame = new byte[29];
            frame[0] = 28;
            frame[1] = 0x02;
            frame[2] = type;
            frame[3] = 28;
            Encoding.ASCII.GetBytes("000123").CopyTo(frame, 4);
            // The block number goes in big-endian order: block 1 becomes 00 01, and the final
            // block 0xFFFF becomes FF FF.
            frame[10] = (byte)(block >> 8);
            frame[11] = (byte)block;
            payload.CopyTo(frame, 12);
            frame[28] = 0x03;
            return frame;
        }

        private static byte[] Payload(string text)
        {
            // The payload is always 16 bytes, and unused bytes stay zero; text longer than 16
            // characters makes CopyTo throw.
            byte[] payload = new byte[16];
            Encoding.ASCII.GetBytes(text).CopyTo(payload, 0);
            return payload;
        }

        [Theory]
        [InlineData("ok", "Can you repeat that?")]
        [InlineData("repeated block", "Can you repeat that?")]
        [InlineData("bad checksum", null)]
        [InlineData("missing block", null)]
        public void MultiPartMessageIsJoinedOnlyWhenWholeAndChecked(string variant, string expected)
        {
            string text = "Can you repeat that?";
            int sum = 0;
            // Adds up the ASCII codes of the full text; the byte cast below keeps only the low
            // eight bits of the sum.
            foreach (byte b in Encoding.ASCII.GetBytes(text)) sum += b;
            byte[] final = Payload("");
            final[3] = (byte)(variant == "bad checksum" ? sum + 1 : sum); // byte 15 of the final packet
            // The 20-character text is split into "Can you repeat t" for block 1 and "hat?" for
            // block 2, with the rest of block 2 left as zero padding.
            byte[] block1 = Frame(0x80, 1, Payload(text.Substring(0, 16)));
            byte[] block2 = Frame(0x80, 2, Payload(text.Substring(16)));
            byte[][] packets =
                variant == "repeated block" ? new[] { block1, block1, block2 } :
                variant == "missing block" ? new[] { block2 } : new[] { block1, block2 };

            byte[][] message = new byte[packets.Length + 2][];
            // Block 0 gives the text length as four hex digits, so 20 is sent as "0014".
            message[0] = Frame(0x80, 0, Payload(text.Length.ToString("X4")));
            packets.CopyTo(message, 1);
            message[message.Length - 1] = Frame(0x80, 0xFFFF, final);
            ParticipantMessageReceivedEvent e = new ParticipantMessageReceivedEvent();
            e.parse(message);

            // A repeated block still gives the whole text, while a missing block or a wrong
            // checksum gives null instead of a partial message.
            Assert.Equal(expected, e.getParticipantMessage());
        }

        [Theory]
        [InlineData("ALPHA", 1, "A")]
        [InlineData("ALPHA", 0, "J")]
        [InlineData("NUMERIC", 0, "10")]
        [InlineData("NUMERIC", 3, "3")]
        [InlineData("NUMERIC_ZERO_BASED", 0, "0")]
        [InlineData("ALPHA", 10, null)]
        public void SingleResponseLabelsFollowTheType(string type, int key, string label)
        {
            // With ten choices, ALPHA maps key 1 to "A" and key 0 to "J", the tenth letter.
            // NUMERIC maps key 0 to "10", and NUMERIC_ZERO_BASED maps key 0 to "0". Key 10 under
            // ALPHA gets no label.
            SingleResponseMultipleChoice question = new SingleResponseMultipleChoice(MultipleChoiceType.valueOf(type), 10);
            Assert.Equal(label, question.getResponse(key));
        }

        [Fact]
        public void TrueFalseAcceptsOnlyKeysOneAndTwo()
        {
            TrueFalse question = new TrueFalse();
            Assert.Equal("2", question.getResponse(2));
            Assert.Null(question.getResponse(0));
        }

        [Fact]
        public void SelfPacedAnswersAreLabelledPerKeyOrKeptAsText()
        {
            // Each ASCII digit is taken as one key and spaces are skipped, so "13" becomes keys 1
            // and 3, labelled "A,C" for an alpha question.
            byte[] keys = Encoding.ASCII.GetBytes("13              ");
            Assert.Equal("A,C", SelfPacedResponseReceivedEvent.getResponse(keys, new MultipleResponseMultipleChoice(MultipleChoiceType.ALPHA, false)).getResponse());
            // For an essay the bytes are kept as text, and the trailing NUL bytes are removed.
            byte[] essay = Encoding.ASCII.GetBytes("13 apples\0\0\0\0\0\0\0");
            Assert.Equal("13 apples", SelfPacedResponseReceivedEvent.getResponse(essay, new Essay()).getResponse());
        }

        [Theory]
        [InlineData("abc", LicenseTests.ExpiredLicense, LicenseTests.ExpiredChecksum)]
        [InlineData(LicenseTests.Salt, LicenseTests.UndatedLicense, LicenseTests.UndatedChecksum)]
        public void UnreadableSaltOrDateIsInvalid(string salt, string license, string checksum)
        {
            // Each case breaks one input, an unreadable salt with an expired licence or the
            // correct salt with an undated licence, and getInstance must reject both.
            Assert.Throws<InvalidLicenseException>(() => ReceiverManager.getInstance(new License(salt, license, checksum)));
        }
    }
}
