/*
 * When send runs, passes this event's device to the self-paced listener's startingQuestionsEvent.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class SelfPacedStartingQuestionsEvent : SelfPacedEvent
	{
		internal SelfPacedStartingQuestionsEvent()
		{
		}
		
		public override void send()
		{
			HidReceiver.getSelfPacedListener().startingQuestionsEvent(device);
		}
	}
}
