namespace com.garbeno.responsecardsdk.selfpaced
{
	/// <summary>
	/// Passes a list of Receivers and the SelfPacedListener that will 
	/// receive SelfPacedEvents to our PollingSession.startSelfPacedSession
	/// method.
	/// </summary>
	public interface SelfPacedSetting
	{

		/// <summary>
		/// Gets a list of Receiver objects currently connected to the 
		/// system using Response Card SDK.
		/// </summary>
		/// <returns>A list of connect Receivers</returns>
		java.util.List getReceivers();

		/// <summary>
		/// Checks if the initial message is going to be displayed after
		/// the receiver is connected.
		/// </summary>
		/// <returns>True if the message will be displayed</returns>
		bool isDisplayInitialMessage();

		/// <summary>
		/// Gets the display mode for the final message. This includes
		/// a mode that shows the message for each participant once they 
		/// answer the last question and also a mode that will not show a 
		/// final message to any participant.
		/// </summary>
		/// <returns>The type of Final message display True to show a message</returns>
		FinalMessageMode isDisplayFinalMessage();

		/// <summary>
		/// Checks if the Version prompt for Self Paced Participants
		/// will be displayed.
		/// </summary>
		/// <returns>True if the prompt will be displayed.</returns>
		bool isDisplayVersionPrompt();

		/// <summary>
		/// Gets the display mode for the User 
		/// ID prompt for Self Paced Participants.
		/// </summary>
		/// <returns>The mode the user ID will be prompted</returns>
		UserIdPromptMode isDisplayUserIdPrompt();

		/// <summary>
		/// The Version keypad input mode for self paced devices.
		/// Self Paced SDK and devices only support numeric input
		/// device keypad.
		/// </summary>
		/// <returns>Returns the Version keypad input mode</returns>
		KeypadInputMode getVersionKeypadInputMode();

		/// <summary>
		/// Each Self Paced device has an on board keypad that has
		/// alpha numeric input capabilities. The SDK and device
		/// are only able to do numberic input.
		/// </summary>
		/// <returns>The type for user ID input mode. Enter for Numeric is the only input supported</returns>
		KeypadInputMode getUserIdKeypadInputMode();

		/// <summary>
		/// Gets the Self Paced Session listener provided by the Self Paced Setting.
		/// </summary>
		/// <returns>The Listener providing the Session</returns>
		SelfPacedListener getSelfPacedListener();
	}
}
