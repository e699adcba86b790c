/*
 * Adds checks on its setting to the base self-paced session. Starting logins, enabling participant
 * messages and enabling the presenter card each first confirm that a setting exists with at least
 * one receiver and a listener. Every start and stop call records in a flag whether logins or
 * questions are running. The disable calls do nothing when no setting has been given.
 */
using com.garbeno.responsecardsdk.@internal;
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	public sealed class SelfPaced : BaseSelfPaced
	{
		private bool loginsStarted;

		private bool questionsStarted;

		private void validateSelfPaced()
		{
			// The checks run in order and the first failure throws. A missing setting throws with
			// no message, and the other two name what is missing.
			if (selfPacedSetting == null)
			{
				throw new SelfPacedSettingMissingException();
			}
			if (selfPacedSetting.getReceivers() == null || selfPacedSetting.getReceivers().size() == 0)
			{
				throw new SelfPacedSettingMissingException("Receiver is required!");
			}
			if (selfPacedSetting.getSelfPacedListener() == null)
			{
				throw new SelfPacedSettingMissingException("SelfPacedListener is required!");
			}
		}

		public SelfPaced()
		{
			loginsStarted = false;
			questionsStarted = false;
		}

		public SelfPacedSetting getSelfPacedSetting()
		{
			return selfPacedSetting;
		}

		public void setSelfPacedSetting(SelfPacedSetting selfPacedSetting)
		{
			this.selfPacedSetting = selfPacedSetting;
			// Passing null fails on this line, because the listener is read from the setting
			// before anything else happens.
			base.setSelfPacedListener(selfPacedSetting.getSelfPacedListener());
		}

		public override void startLogins()
		{
			validateSelfPaced();
			base.startLogins();
			// The flag is set only after the base call returns, so a start that throws leaves it
			// false.
			loginsStarted = true;
		}

		public override void startQuestions()
		{
			// Unlike startLogins, this does not validate the setting first.
			base.startQuestions();
			questionsStarted = true;
		}

		public override void stopQuestions()
		{
			base.stopQuestions();
			questionsStarted = false;
		}

		public override void stopLogins()
		{
			base.stopLogins();
			loginsStarted = false;
		}

		public void enableParticipantMessages()
		{
			validateSelfPaced();
			// The receiver list goes straight from the setting to the base call, so receivers
			// added to that list later are included on the next call.
			base.enableParticipantMessages(selfPacedSetting.getReceivers());
		}

		public void disableParticipantMessages()
		{
			if (selfPacedSetting != null)
			{
				base.disableParticipantMessages(selfPacedSetting.getReceivers());
			}
		}

		public void enablePresenterCard()
		{
			validateSelfPaced();
			base.enablePresenterCard(selfPacedSetting.getReceivers());
		}

		public void disablePresenterCard()
		{
			if (selfPacedSetting != null)
			{
				base.disablePresenterCard(selfPacedSetting.getReceivers());
			}
		}
	}
}
