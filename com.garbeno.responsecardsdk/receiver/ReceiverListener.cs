namespace com.garbeno.responsecardsdk.receiver
{
	/// <summary>
	/// Provides methods for listening for when receivers are removed 
	/// from and added to the communications layer of the Response Card SDK. 
	/// </summary>
	public interface ReceiverListener
	{
		/// <summary>
		/// Triggered every time a Receiver is attached
		/// or becomes connected. 
		/// </summary>
		/// <param name="receiver">The Receiver connected</param>
		void receiverAdded(Receiver receiver);

		/// <summary>
		/// Triggered every time a Receiver is removed
		/// or becomes in-active.
		/// </summary>
		/// <param name="receiver">The Receiver removed</param>
		void receiverRemoved(Receiver receiver);
	}
}
