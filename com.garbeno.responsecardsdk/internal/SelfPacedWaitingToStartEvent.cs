/*
 * When send runs, passes this event's device to the self-paced listener's waitingToStartEvent.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class SelfPacedWaitingToStartEvent : SelfPacedEvent
	{
		internal SelfPacedWaitingToStartEvent()
		{
		}
		
		public override void send()
		{
			HidReceiver.getSelfPacedListener().waitingToStartEvent(device);
		}
	}
}
