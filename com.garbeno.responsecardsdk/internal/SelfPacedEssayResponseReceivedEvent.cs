/*
 * Rebuilds a self-paced essay answer sent as several messages: a start message with the declared
 * total length and question number, one or more payload messages, and a final message carrying a
 * checksum. parse checks the framing, collects the payload from the middle messages, verifies it
 * against the checksum and builds a Response with the device and question index. send forwards
 * that response to the self-paced listener only when the checksum matched.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedEssayResponseReceivedEvent : global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        /// <summary>
        /// Stays false unless the checksum check passes, so a missing or malformed final message
        /// suppresses send.
        /// </summary>
        private bool validChecksum;
        private int totalLength;
        private byte checksum;
        private int questionIndex;
        private global::com.garbeno.responsecardsdk.Response response;

        internal SelfPacedEssayResponseReceivedEvent()
          : base()
        {
            this.validChecksum = false;
        }

        private void parseStartMessage(byte[] message)
        {
            this.parseLength(message);
            this.parseQuestionIndex(message);
        }

        private void parseFinalMessage(byte[] message)
        {
            this.parseChecksum(message);
        }

        private void parseResponseMessages(java.util.List messages)
        {
            // Uses totalLength from the start message, so parseStartMessage must run before this
            // method.
            byte[] bytes = this.getMultiMessageBytes(messages, this.totalLength, 12, 16);
            this.validChecksum = isValidChecksum(bytes, this.checksum);
            parseResponse(bytes);
        }

        private void parseLength(byte[] message)
        {
            byte[] lengthBytes = java.util.Arrays.copyOfRange(message, 12, 16);
            // Bytes 12 to 15 hold four ASCII hex digits; for example, "001A" gives a total length
            // of 26.
            this.totalLength = java.lang.Integer.parseInt(java.lang.String.newhelper(lengthBytes, org.apache.commons.codec.Charsets.US_ASCII), 16);
        }

        private void parseQuestionIndex(byte[] message)
        {
            // The device sends a one-based question number, and subtracting 1 makes it zero-based,
            // so 1 becomes 0.
            this.questionIndex = global::com.garbeno.responsecardsdk.@internal.ListenerEvent.hexByteToInt(message[16]) - 1;
        }

        private void parseChecksum(byte[] message)
        {
            // The checksum is the single byte at offset 15 of the final message.
            this.checksum = message[15];
        }

        private void parseResponse(byte[] bytes)
        {
            // When no payload bytes were produced, response stays unset.
            if (bytes != null)
            {
                this.response = global::com.garbeno.responsecardsdk.@internal.SelfPacedResponseReceivedEvent.getResponse(java.util.Arrays.copyOfRange(bytes, 0, bytes.Length), new global::com.garbeno.responsecardsdk.question.Essay());
                this.response.setDevice(this.device);
                this.response.setQuestionIndex(java.lang.Integer.valueOf(this.questionIndex));
            }
        }

        public int getTotalLength()
        {
            return this.totalLength;
        }

        public byte getChecksum()
        {
            return this.checksum;
        }

        public int getQuestionIndex()
        {
            return this.questionIndex;
        }

        public global::com.garbeno.responsecardsdk.Response getResponse()
        {
            return this.response;
        }

        public override void parse(params byte[][] messages)
        {
            base.parse(messages);
            // At least three messages are needed: a start message, at least one payload message
            // and a final message; shorter input leaves only the base fields parsed.
            if (messages.Length > 2 && isStartMessage(messages[0]))
            {
                this.parseStartMessage(messages[0]);
                byte[] finalMessage = messages[messages.Length - 1];
                if (isFinalMessage(finalMessage))
                {
                    this.parseFinalMessage(finalMessage);
                    java.util.List responseMessages = new java.util.ArrayList();
                    // Only the middle messages are collected; with four messages, indices 1 and 2
                    // become the payload.
                    for (int index = 1; index < messages.Length - 1; index += 1)
                    {
                        responseMessages.add(messages[index]);
                    }
                    this.parseResponseMessages(responseMessages);
                }
            }
        }

        public override void send()
        {
            // A response whose checksum did not match is silently dropped.
            if (this.validChecksum)
            {
                global::com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().responseReceivedEvent(this.response);
            }
        }
    }
}
