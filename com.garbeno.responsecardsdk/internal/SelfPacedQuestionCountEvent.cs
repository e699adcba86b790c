using System;

namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedQuestionCountEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        private com.garbeno.responsecardsdk.selfpaced.QuestionList questionList;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedQuestionCountEvent() : base()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            // The list is stored per device here, and question-block and final-send parsing later
            // read it from there.
            questionList = com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().getQuestionList(device);
            SelfPacedEvent.QUESTION_LIST_MAP.put(device.getId(), questionList);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] bs = getSelfPacedResponseMessage(unchecked((byte) -12));
            sbyte b = (sbyte) getSettingHighBits(com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.RESEND);
            sbyte b2 = (sbyte) getSettingLowBits();
            // The question count is sent as three zero-padded ASCII digits, so 7 becomes "007".
            // Counts over 999 lose their trailing digits in the 3-byte copy.
            byte[] array = System.Text.Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.leftPad(System.Convert.ToString(questionList.getQuestions().size()), 3, '0'));
            bs[11] = (byte) b;
            bs[12] = (byte) b2;
            Array.Copy(array, 0, bs, 13, 3);
            return bs;
        }
    }
}
