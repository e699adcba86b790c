/*
 * Builds the opening display text sent back to a device: send fetches the device's initial message
 * from the self-paced listener, and getWriteMessage encodes it into the reply. send must run
 * first, because getWriteMessage reads the stored message.
 */
using System;
using System.Text;

namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedInitialMessageEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        private com.garbeno.responsecardsdk.selfpaced.DisplayMessage displayMessage;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedInitialMessageEvent() : base()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            displayMessage = com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().getInitialMessage(device);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] message = getSelfPacedResponseMessage(unchecked((byte) -9));
            // The top line is padded to 10 characters and the bottom line to 16.
            byte[] topMessage = Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.rightPad(displayMessage.getTopMessage(), 10, ' '));
            byte[] bottomMessage = Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.rightPad(displayMessage.getBottomMessage(), 16, ' '));
            // The bottom line goes into offsets 11 to 26 and the top line into offsets 27 to 36,
            // which is the reverse of the layout that SelfPacedFinalMessageEvent uses.
            Array.Copy(bottomMessage, 0, message, 11, 16);
            Array.Copy(topMessage, 0, message, 27, 10);
            return message;
        }
    }
}
