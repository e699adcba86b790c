namespace com.garbeno.responsecardsdk.selfpaced
{
	/// <summary>
	/// Self Paced Listener that are used to handle events for the Self Paced Session
	/// created in our SelfPacedSettings.
	/// </summary>
	public interface SelfPacedListener
	{

		/// <summary>
		/// Triggered when a message is received from a Device while a
		/// Self Paced Session is running with this Self Paced Listener.
		/// </summary>
		/// <param name="d">The device sending the message.</param>
		/// <param name="str">The message being sent.</param>
		void participantMessageReceivedEvent(Device d, string str);

		/// <summary>
		/// Triggered when Presenter cards are pressed and Presenter 
		/// Cards are turned on while a Self Paced Session is running
		/// with this Self Paced Listener.
		/// </summary>
		/// <param name="d">The device with Presenter Cards enabled.</param>
		/// <param name="pcc">Holds the information of which Presenter Card was pressed.</param>
		void presenterCardCommandReceivedEvent(Device d, PresenterCardCommand pcc);

		/// <summary>
		/// Triggered when a Response is received from a Device while a
		/// Self Paced Session is running with this Self Paced Listener.
		/// Responses to Questions go through here. Invalid responses are
		/// responses that do not count as an answer.
		/// </summary>
		/// <param name="r">Participant response to a question</param>
		void responseReceivedEvent(Response r);

		/// <summary>
		/// The Final Message the Self Paced Session will display when it is done
		/// </summary>
		/// <param name="d">The device receiving the final message.</param>
		/// <returns>The final message for the Self Paced Session. This can contain
		/// participant score, Token or a prompt saving that the participant is finished.</returns>
		DisplayMessage getFinalMessage(Device d);

		/// <summary>
		/// Final Send Event. The final send is different from the Final Message.
		/// Final send is triggered when the final question of the session. It prompts
		/// the potential of modifying the response string to be sent back. So this is the
		/// time for users to input their score or token and have it npdate here. This is 
		/// triggered before any other final message called
		/// </summary>
		/// <param name="d">The device that is sending the final send message.</param>
		/// <param name="l">A full list of the answers that are sent back.</param>
		void finalSendEvent(Device d, java.util.List l);

		/// <summary>
		/// Initial Message for the Self Paced Session. The initial message prompts users to being
		/// the self paced session or to exit the input of their User ID.
		/// </summary>
		/// <param name="d">Device receiving the Initial Message</param>
		/// <returns>The initial Message</returns>
		DisplayMessage getInitialMessage(Device d);

		/// <summary>
		/// The event triggered when a user cancels the login and exits.
		/// </summary>
		/// <param name="d">Device to receive the cancel</param>
		void loginCancelledEvent(Device d);

		/// <summary>
		/// A login event is triggered when the system detects that the user
		/// is starting the self paced session
		/// </summary>
		/// <param name="d">Device responsible for username and token</param>
		/// <returns>the Self Paced Mode to run after login is completed.</returns>
		SelfPacedMode loginInitiatedEvent(Device d);

		/// <summary>
		/// Provides a method for authentication of the token received at participant login.
		/// Method should tell system whether the token received is valid and unique. Simple
		/// check can include making sure it is in the correct format, has a prefix, and
		/// is not a duplicate
		/// </summary>
		/// <param name="d">Device responsible for the token check</param>
		/// <param name="str">The response sent back from the device.</param>
		string selfPacedTokenEvent(Device d, string str);

		/// <summary>
		/// Provides the Question List Defined in the Self Paced Session to verify
		/// question bounds and gather details for the question list. The Question List
		/// is where a User sets a description for the session and a list of questions that
		/// are linked to the devices. They do have some checks to see if the questions 
		/// presented are valid and to make sure clients recieve what they expect. Device is
		/// the device used as reference.
		/// </summary>
		/// <param name="d">Device being passed in</param>
		/// <returns>a question list of the linked questions</returns>
		QuestionList getQuestionList(Device d);

		/// <summary>
		/// Triggered when all logins are complete and right as
		/// the questions are about to start
		/// </summary>
		/// <param name="d">The device that is preparing to start questions</param>
		void startingQuestionsEvent(Device d);

		/// <summary>
		/// Provides authentication for a given user. Since this is called the when the user
		/// login attempt is active and the code is Hard Coded we need a listener to confirm
		/// token and poll number so we can get around the hardcode without worries.
		/// </summary>
		/// <param name="d">The device to check</param>
		/// <param name="p">The Participant ID</param>
		bool isValidParticipant(Device d, Participant p);

		/// <summary>
		/// Provide authentication for a software version when the login occurs 
		/// </summary>
		/// <param name="d">The device to check</param>
		/// <param name="str">The version number</param>
		bool isValidVersion(Device d, string str);

		/// <summary>
		/// Event triggered the moment after the login occurs and we are right before
		/// the start of the question session. Think of this like the starting posistion
		/// right before the race starts. You have all the users their and all of them
		/// have logged in as of right now, but not anything has been set off yet.
		/// </summary>
		/// <param name="d">Device that is starting the event</param>
		void waitingToStartEvent(Device d);
	}
}
