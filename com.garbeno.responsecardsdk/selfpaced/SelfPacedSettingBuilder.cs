/*
 * Collects self-paced options through chained setters that each return the builder. It also
 * implements SelfPacedSetting itself, so build returns this same object, not a copy. The defaults
 * are no user-ID prompt, an alphanumeric keypad for both user ID and version, no initial message,
 * no version prompt and the final message off. Receivers and listener start as null, and SelfPaced
 * rejects a setting without them.
 */
using java.lang;
using java.util;

namespace com.garbeno.responsecardsdk.selfpaced
{
	public class SelfPacedSettingBuilder : Object, SelfPacedSetting
	{
		public SelfPacedSettingBuilder()
		{
			displayUserIdPrompt = UserIdPromptMode.off;
			userIdKeypadInputMode = KeypadInputMode.alphaNumeric;
			displayInitialMessage = false;
			displayVersionPrompt = false;
			versionKeypadInputMode = KeypadInputMode.alphaNumeric;
			displayFinalMessage = FinalMessageMode.off;
		}

		public virtual SelfPacedSetting build()
		{
			// Setters called after build still change the returned setting, because both are the
			// same object.
			return this;
		}

		public virtual SelfPacedSettingBuilder setSelfPacedListener(SelfPacedListener selfPacedListener)
		{
			this.selfPacedListener = selfPacedListener;
			return this;
		}

		public virtual SelfPacedSettingBuilder setReceivers(List receivers)
		{
			// The list is kept by reference, so later changes to it show up here. SelfPaced
			// rejects a null or empty list.
			this.receivers = receivers;
			return this;
		}

		public virtual SelfPacedListener getSelfPacedListener()
		{
			return selfPacedListener;
		}

		public virtual List getReceivers()
		{
			return receivers;
		}

		/// <summary>
		/// Despite the is prefix, this returns a three-way UserIdPromptMode, not a bool.
		/// </summary>
		public virtual UserIdPromptMode isDisplayUserIdPrompt()
		{
			return displayUserIdPrompt;
		}

		public virtual SelfPacedSettingBuilder setDisplayUserIdPrompt(UserIdPromptMode userIdPromptMode)
		{
			displayUserIdPrompt = userIdPromptMode;
			return this;
		}

		public virtual KeypadInputMode getUserIdKeypadInputMode()
		{
			return userIdKeypadInputMode;
		}

		public virtual SelfPacedSettingBuilder setUserIdKeypadInputMode(KeypadInputMode userIdKeypadInputMode)
		{
			this.userIdKeypadInputMode = userIdKeypadInputMode;
			return this;
		}

		public virtual bool isDisplayInitialMessage()
		{
			return displayInitialMessage;
		}

		public virtual SelfPacedSettingBuilder setDisplayInitialMessage(bool displayInitialMessage)
		{
			this.displayInitialMessage = displayInitialMessage;
			return this;
		}

		public virtual bool isDisplayVersionPrompt()
		{
			return displayVersionPrompt;
		}

		public virtual SelfPacedSettingBuilder setDisplayVersionPrompt(bool displayVersionPrompt)
		{
			this.displayVersionPrompt = displayVersionPrompt;
			return this;
		}

		public virtual KeypadInputMode getVersionKeypadInputMode()
		{
			return versionKeypadInputMode;
		}

		public virtual SelfPacedSettingBuilder setVersionKeypadInputMode(KeypadInputMode versionKeypadInputMode)
		{
			this.versionKeypadInputMode = versionKeypadInputMode;
			return this;
		}

		/// <summary>
		/// Returns one of three FinalMessageMode values, not a bool.
		/// </summary>
		public virtual FinalMessageMode isDisplayFinalMessage()
		{
			return displayFinalMessage;
		}

		public virtual SelfPacedSettingBuilder setDisplayFinalMessage(FinalMessageMode finalMessageMode)
		{
			displayFinalMessage = finalMessageMode;
			return this;
		}

		/// <summary>
		/// SelfPaced reads these receivers when it enables or disables participant messages and the
		/// presenter card.
		/// </summary>
		private List receivers;

		/// <summary>
		/// SelfPaced requires this listener, and setSelfPacedSetting hands it to the base session.
		/// </summary>
		private SelfPacedListener selfPacedListener;

		private UserIdPromptMode displayUserIdPrompt;

		private KeypadInputMode userIdKeypadInputMode;

		private bool displayInitialMessage;

		private bool displayVersionPrompt;

		private KeypadInputMode versionKeypadInputMode;

		private FinalMessageMode displayFinalMessage;
	}
}
