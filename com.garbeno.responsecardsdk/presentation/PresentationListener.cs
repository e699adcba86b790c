namespace com.garbeno.responsecardsdk.presentation
{
	/// <summary>
	/// A PresentationListener provides a way to listen for events 
	/// from a Presentation Session.
	/// </summary>
	public interface PresentationListener
	{
		/// <summary>
		/// Triggered when a message is received from a Device while a
		/// Presentation Session is running with this Presentation Listener.
		/// </summary>
		/// <param name="d"> The device sending the message.</param>
		/// <param name="str"> The message being sent.</param>
		void participantMessageReceivedEvent(Device d, string str);
		/// <summary>
		/// Checks to see if a Participant is valid for receiving
		/// Polling Feedback when a Participant Log In is enabled
		/// in Presentation Settings.
		/// </summary>
		bool isValidParticipantLogin(Device d, Participant p);
		/// <summary>
		/// Triggered when Presenter cards are pressed and Presenter 
		/// Cards are turned on while a Presentation Session is running
		/// with this Presentation Listener.
		/// </summary>
		/// <param name="d">The device with Presenter Cards enabled.</param>
		/// <param name="pcc">Holds the information of which
		/// Presenter Card was pressed</param>
		void presenterCardCommandReceivedEvent(Device d, PresenterCardCommand pcc);
		/// <summary>
		/// Raised for each response received while a Presentation Session runs with this listener.
		/// </summary>
		void responseReceivedEvent(Response r);
	}
}
