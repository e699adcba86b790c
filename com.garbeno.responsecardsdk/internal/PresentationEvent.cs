namespace com.garbeno.responsecardsdk.@internal
{
	
	
	/// <summary>
	/// Abstract class whose subclasses represent events related to change
	/// in the presentation programming mode.
	/// </summary>
	abstract internal class PresentationEvent:ListenerEvent
	{
		/// <summary>
		/// Only code inside the assembly can create these events.
		/// </summary>
		internal PresentationEvent()
		{
		}
	}
}
