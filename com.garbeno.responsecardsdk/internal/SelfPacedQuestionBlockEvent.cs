/*
 * Returns one block of up to 25 question bytes when a device asks for a range of questions. parse
 * reads the requested range number from the packet. send loads the question list that
 * SelfPacedQuestionCountEvent stored for the device, and getWriteMessage slices that list and
 * encodes the slice.
 */
using System;

namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedQuestionBlockEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        private com.garbeno.responsecardsdk.selfpaced.QuestionList questionList;

        private byte questionRange;

        private const int QUESTION_RANGE_SIZE = 25;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedQuestionBlockEvent() : base()
        {
        }

        private void parseQuestionRange(byte[] bytes)
        {
            // The range number is the byte at offset 12 and is echoed back at offset 11 of the
            // reply.
            questionRange = (byte) bytes[12];
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private byte[] getQuestionBlock()
        {
            int questionCount = questionList.getQuestions().size();
            // The byte is cast to a signed value and shifted up by 128, so the raw byte 0x80
            // selects range 0 and 0x81 selects range 1; each range starts 25 questions after the
            // previous one.
            int firstQuestion = ((sbyte) questionRange + 128) * QUESTION_RANGE_SIZE;
            // A full block is sent while at least 25 questions remain from firstQuestion onward;
            // otherwise the remainder after dividing the count by 25 is used. For example, with 60
            // questions, range 1 covers questions 25 to 49, and range 2 gets 60 % 25 = 10
            // questions, 50 to 59.
            int newSize = ((questionCount >= firstQuestion + QUESTION_RANGE_SIZE) ? QUESTION_RANGE_SIZE : questionCount % QUESTION_RANGE_SIZE);
            byte[] block = new byte[newSize];
            for (int i = 0; i < newSize; i++)
            {
                com.garbeno.responsecardsdk.@internal.Question question = (com.garbeno.responsecardsdk.@internal.Question)questionList.getQuestions().get(firstQuestion + i);
                block[i] = question.getByteValue();
            }
            return block;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void parse(params byte[][] bytes)
        {
            byte[] bytes2 = bytes[0];
            base.parse(bytes2);
            parseQuestionRange(bytes2);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            // The list comes from the shared map rather than from the listener, so the question
            // count exchange must already have happened for this device.
            questionList = (com.garbeno.responsecardsdk.selfpaced.QuestionList)SelfPacedEvent.QUESTION_LIST_MAP.get(device.getId());
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] message = getSelfPacedResponseMessage(unchecked((byte) -121));
            byte[] block = getQuestionBlock();
            // The question bytes follow the echoed range byte from offset 12, one byte per
            // question.
            message[11] = questionRange;
            Array.Copy(block, 0, message, 12, block.Length);
            return message;
        }
    }
}
