/*
 * Answers a device's request for its closing display text: send asks the self-paced listener for
 * the device's final message and stores it, and getWriteMessage builds the reply from that stored
 * message. send must run before getWriteMessage, because the reply reads the message that send
 * stores.
 */
using System;
using System.Text;

namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedFinalMessageEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        private com.garbeno.responsecardsdk.selfpaced.DisplayMessage finalMessage;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedFinalMessageEvent() : base()
        {
        }

        public com.garbeno.responsecardsdk.selfpaced.DisplayMessage getFinalMessage()
        {
            return finalMessage;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            // The message is kept on the instance so that getWriteMessage, called afterwards on
            // the same event, can encode it.
            finalMessage = com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().getFinalMessage(device);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] message = getSelfPacedResponseMessage(unchecked((byte) -10));
            // Each line is right-padded with spaces to the width of its slot. The top line fills
            // offsets 11 to 26 (16 bytes) and the bottom line fills offsets 27 to 36 (10 bytes).
            // Array.Copy copies exactly that many bytes from the start of each encoded line.
            byte[] topMessage = Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.rightPad(finalMessage.getTopMessage(), 16, ' '));
            byte[] bottomMessage = Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.rightPad(finalMessage.getBottomMessage(), 10, ' '));
            Array.Copy(topMessage, 0, message, 11, 16);
            Array.Copy(bottomMessage, 0, message, 27, 10);
            return message;
        }
    }
}
