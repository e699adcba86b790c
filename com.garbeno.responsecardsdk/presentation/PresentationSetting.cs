namespace com.garbeno.responsecardsdk.presentation
{
	/// <summary>
	/// Passes a list of Receivers and the PresentationListener that will 
	/// receive PresentationEvents to our PollingSession.startPresentationSession
	/// method.
	/// </summary>
	public interface PresentationSetting
	{
		/// <summary>
		/// Gets a list of Receiver objects currently connected to the 
		/// system using Response Card SDK.
		/// </summary>
		/// <returns>A list of connect Receivers</returns>
		java.util.List getReceivers();

		/// <summary>
		/// Gets the PresentationListener that will receive PresentationEvents.
		/// </summary>
		/// <returns>The PresentationListener that will receive PresentationEvents</returns>
		PresentationListener getPresentationListener();
	}
}
