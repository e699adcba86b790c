/*
 * Reacts to a device cancelling its self-paced login by telling the self-paced listener which
 * device did so. The event only notifies the listener and builds no data of its own.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedLoginCancelledEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedLoginCancelledEvent() : base()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().loginCancelledEvent(device);
        }
    }
}
