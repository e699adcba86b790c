/*
 * Decodes a device's final upload of self-paced answers. parse receives either a full sequence of
 * packets (a start packet, one or more response packets, then a final packet) or the final packet
 * alone. A full sequence has its declared length and checksum read, its payload checked, and its
 * payload split into Response objects against the question list that SelfPacedQuestionCountEvent
 * stored for the device. The outcome goes into a static map shared by all instances, keyed by
 * device id, so a later final-only packet gets the same acknowledgement for up to 3000 ms. send
 * passes the responses to the listener only when the checksum passed, and getWriteMessage reports
 * that result back to the device.
 */
using System;
using System.Text;

using S = IKVM.Attributes.SignatureAttribute;

namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed partial class SelfPacedFinalSendEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        /// <summary>
        /// The checksum result is echoed to the device by getWriteMessage. The responsesReady field
        /// below gates whether send notifies the listener.
        /// </summary>
        private bool validChecksum;

        private bool responsesReady;

        private int totalLength;

        private byte checksum;

        [S("Ljava/util/List<Lcom/garbeno/responsecardsdk/Response;>;")]
        private java.util.List responses;

        /// <summary>
        /// Static and concurrent, so the outcome of one event instance can be read by a later
        /// instance for the same device.
        /// </summary>
        [S("Ljava/util/concurrent/ConcurrentHashMap<Ljava/lang/String;Lcom/garbeno/responsecardsdk/internal/SelfPacedFinalSendEvent$SelfPacedFinalSendResult;>;")]
        private static java.util.concurrent.ConcurrentHashMap SELF_PACED_FINAL_SEND_RESULT_MAP;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedFinalSendEvent() : base()
        {
            this.validChecksum = false;
            this.responsesReady = false;
            this.responses = new java.util.ArrayList();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseCompleteFinalSend(params byte[][] bytes)
        {
            // At least three packets are required: the start packet, at least one response packet
            // and the final packet. With fewer packets nothing is parsed, and validChecksum stays
            // false.
            if (bytes.Length > 2)
            {
                parseStartMessage(bytes[0]);
                // The last packet must be recognised as a final message before the response
                // packets in between are used.
                byte[] finalMessage = bytes[bytes.Length - 1];
                if (isFinalMessage(finalMessage))
                {
                    parseFinalMessage(finalMessage);
                    java.util.List responseMessages = new java.util.ArrayList();
                    // Only the packets between the first and the last are collected, in order, as
                    // response packets.
                    for (int i = 1; i < bytes.Length - 1; i++)
                    {
                        responseMessages.add(bytes[i]);
                    }
                    parseResponseMessages(responseMessages);
                }
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseIncompleteFinalSend(params byte[][] bytes)
        {
            // Only the final packet arrived, so the checksum is not recomputed. The cached outcome
            // for this device decides the reply, and if no entry exists the reply reports failure.
            SelfPacedFinalSendEvent.SelfPacedFinalSendResult selfPacedFinalSendResult = (SelfPacedFinalSendEvent.SelfPacedFinalSendResult)SELF_PACED_FINAL_SEND_RESULT_MAP.get(device.getId());
            if (selfPacedFinalSendResult != null)
            {
                // responsesReady is not set on this path, so send does not deliver responses a
                // second time.
                validChecksum = selfPacedFinalSendResult.isValid();
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseStartMessage(byte[] bytes)
        {
            parseLength(bytes);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseFinalMessage(byte[] bytes)
        {
            parseChecksum(bytes);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining), S("(Ljava/util/List<[B>;)V")]
        private void parseResponseMessages(java.util.List responseMessages)
        {
            // The response packets are joined into one payload of totalLength bytes, using offsets
            // 12 to 15 of each packet.
            byte[] payload = getMultiMessageBytes(responseMessages, totalLength, 12, 16);
            validChecksum = isValidChecksum(payload, checksum);
            parseResponses(payload);
            // Responses reach the listener only when the checksum matched, even though
            // parseResponses has already run.
            responsesReady = validChecksum;
            // Each complete final send replaces the device's cached result and starts its 3000 ms
            // window.
            SELF_PACED_FINAL_SEND_RESULT_MAP
                .put(device.getId(), new SelfPacedFinalSendEvent.SelfPacedFinalSendResult(this, validChecksum));
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseLength(byte[] bytes)
        {
            bytes = java.util.Arrays.copyOfRange(bytes, 12, 16);
            // Offsets 12 to 15 of the start packet hold the payload length as four ASCII hex
            // digits. For example, "01A4" parses to 420.
            totalLength = java.lang.Integer.parseInt(Encoding.ASCII.GetString(bytes), 16);
        }

        private void parseChecksum(byte[] bytes)
        {
            // The checksum is the single byte at offset 15 of the final packet.
            checksum = bytes[15];
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseResponses(byte[] bytes)
        {
            if (bytes != null && validChecksum)
            {
                // This is the question list stored by SelfPacedQuestionCountEvent.send for the
                // same device id.
                com.garbeno.responsecardsdk.selfpaced.QuestionList questionList = (com.garbeno.responsecardsdk.selfpaced.QuestionList)SelfPacedEvent.QUESTION_LIST_MAP.get(device.getId());
                int responseStart = 0;
                int questionIndex = 0;
                // A copy with one extra byte set to 28 ends the last answer the same way the
                // separators end the others, so the loop emits it as well. For example, payload
                // [a, 28, b] becomes [a, 28, b, 28] and yields two responses, [a] and [b], with
                // question indices 0 and 1.
                byte[] separatedBytes = java.util.Arrays.copyOf(bytes, bytes.Length + 1);
                separatedBytes[separatedBytes.Length - 1] = 28;
                for (int i = 0; i < separatedBytes.Length; i++)
                {
                    if ((sbyte)separatedBytes[i] == 28)
                    {
                        // The question for each answer is chosen by how many responses have
                        // already been added, so answers map to questions in list order.
                        com.garbeno.responsecardsdk.@internal.Question question = (com.garbeno.responsecardsdk.@internal.Question)questionList.getQuestions().get(responses.size());
                        com.garbeno.responsecardsdk.Response response = SelfPacedResponseReceivedEvent.getResponse(java.util.Arrays.copyOfRange(separatedBytes, responseStart, i), question);
                        response.setDevice(device);
                        response.setQuestionIndex(java.lang.Integer.valueOf(questionIndex));
                        responses.add(response);
                        responseStart = i + 1;
                        questionIndex++;
                    }
                }
            }
        }

        public int getTotalLength()
        {
            return totalLength;
        }

        public byte getChecksum()
        {
            return checksum;
        }

        [S("()Ljava/util/List<Lcom/garbeno/responsecardsdk/Response;>;")]
        public java.util.List getResponses()
        {
            return responses;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void parse(params byte[][] bytes)
        {
            base.parse(bytes);
            // The type of the first packet selects the path. A start packet means a complete
            // upload, while a final packet alone means a repeat whose outcome is cached.
            if (isStartMessage(bytes[0]))
            {
                parseCompleteFinalSend(bytes);
            }
            else if (isFinalMessage(bytes[0]))
            {
                parseIncompleteFinalSend(bytes);
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            // The listener is notified only after a complete send whose checksum matched.
            if (responsesReady)
            {
                com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().finalSendEvent(device, responses);
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] message = getSelfPacedResponseMessage((byte) 118);
            // Offset 11 carries 1 when the checksum matched (directly or through a cached result
            // that has not expired), and 0 otherwise.
            message[11] = (byte) (validChecksum ? 1 : 0);
            return message;
        }

        static SelfPacedFinalSendEvent()
        {
            SELF_PACED_FINAL_SEND_RESULT_MAP = new java.util.concurrent.ConcurrentHashMap();
        }
    }
}
