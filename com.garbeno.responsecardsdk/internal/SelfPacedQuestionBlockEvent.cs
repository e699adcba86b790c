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
            questionRange = (byte) bytes[12];
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private byte[] getQuestionBlock()
        {
            int num = questionList.getQuestions().size();
            // The range byte is read signed and offset by 128 to give the block index, and each
            // block holds 25 questions. A raw byte of 0x81 is -127 signed, so it is block 1,
            // starting at question 25.
            int num2 = ((sbyte) questionRange - -128
            ) * 25;
            // A full block is sent when at least 25 questions remain. Otherwise the remainder is
            // sent: 60 questions give 25, 25, then 10. When the count is an exact multiple of 25,
            // asking past the last block gives an empty block.
            int newSize = ((num >= num2 + 25) ? 25 : num % 25);
            byte[] array = new byte[newSize];
            for (int i = 0; i < newSize; i++)
            {
                com.garbeno.responsecardsdk.@internal.Question question = (com.garbeno.responsecardsdk.@internal.Question)questionList.getQuestions().get(num2 + i);
                array[i] = (byte)question.getByteValue();
            }
            return array;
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
            // Uses the list stored by the question-count event for this device, so that exchange
            // must come first.
            questionList = (com.garbeno.responsecardsdk.selfpaced.QuestionList)SelfPacedEvent.QUESTION_LIST_MAP.get(device.getId());
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] bs = getSelfPacedResponseMessage(unchecked((byte) -121));
            byte[] array = getQuestionBlock();
            // The range byte is echoed back so the keypad can match the block to its request.
            bs[11] = (byte) questionRange;
            Array.Copy(array, 0, bs, 12, array.Length);
            return bs;
        }
    }
}
