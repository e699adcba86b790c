/*
 * Answers a device's request for the number of questions. send gets the question list from the
 * listener and also stores it in the shared map keyed by device id, where
 * SelfPacedQuestionBlockEvent and SelfPacedFinalSendEvent later look it up. getWriteMessage then
 * encodes settings for RESEND mode and the question count.
 */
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
            questionList = com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().getQuestionList(device);
            // Storing the list here is what lets the later block and final send events for the
            // same device find their questions.
            SelfPacedEvent.QUESTION_LIST_MAP.put(device.getId(), questionList);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] message = getSelfPacedResponseMessage(unchecked((byte) -12));
            // The settings byte is always built for RESEND mode, whatever mode the login step
            // chose.
            byte highBits = getSettingHighBits(com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.RESEND);
            byte lowBits = getSettingLowBits();
            // The count is written as three zero-padded ASCII digits at offsets 13 to 15; for
            // example, 7 questions become "007".
            byte[] questionCount = System.Text.Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.leftPad(System.Convert.ToString(questionList.getQuestions().size()), 3, '0'));
            message[11] = highBits;
            message[12] = lowBits;
            Array.Copy(questionCount, 0, message, 13, 3);
            return message;
        }
    }
}
