/*
 * Public presentation object holding a PresentationSetting and a Question. start throws unless
 * both are set, then delegates to BasePresentation. Each enable method throws when the setting is
 * missing, while each disable method simply does nothing in that case. Enabling required
 * participant logins also rejects the setting when any receiver fails the model and firmware
 * check. isRequireParticipantLoginsSupported turns that check into a bool.
 */
namespace com.garbeno.responsecardsdk.presentation
{
	public sealed class Presentation : global::com.garbeno.responsecardsdk.@internal.BasePresentation
	{
		private bool isStarted;
		
		private const string RF_02_MODEL = "RRRF-02";
		
		private const string REQUIRE_PARTICIPANT_LOGINS_SUPPORTED_VERSION = "0.3.4";
		
		private void validatePresentation()
		{
			validatePresentationSetting();
			validatePresentationQuestion();
		}
		
		private void validatePresentationSetting()
		{
			// Throws PresentationSettingMissingException when no setting has been given.
			if (presentationSetting == null)
			{
				throw new PresentationSettingMissingException();
			}
		}
		
		private void validateParticipantLoginSupport()
		{
			validatePresentationSetting();
			// A null receiver list passes the check, because there is no receiver to reject.
			if (presentationSetting.getReceivers() != null)
			{
				var unsupportedReceivers = new global::java.util.ArrayList();
				var receivers = presentationSetting.getReceivers();
				var iterator = receivers.iterator();
				while (iterator.hasNext())
				{
					var receiver = (global::com.garbeno.responsecardsdk.receiver.Receiver)iterator.next();
					if (!isValidParticipantLoginReceiver(receiver))
					{
						((global::java.util.List)unsupportedReceivers).add(receiver);
					}
				}

				// Throws only after every receiver has been checked, so the exception lists every
				// unsupported receiver.
				if (((global::java.util.List)unsupportedReceivers).size() > 0)
				{
					throw new ParticipantLoginsNotSupportedException(unsupportedReceivers);
				}
			}
		}
		
		private void validatePresentationQuestion()
		{
			if (question == null)
			{
				throw new PresentationQuestionMissingException();
			}
		}
		
		private bool isValidParticipantLoginReceiver(global::com.garbeno.responsecardsdk.receiver.Receiver receiver)
		{
			// A receiver is rejected if its model equals RF_02_MODEL or if its firmware version
			// is lower than "0.3.4", compared part by part as numbers.
			return receiver.getModel() == RF_02_MODEL || global::com.garbeno.responsecardsdk.@internal.HidReceiver.compareFirmwareVersions(receiver.getFirmwareVersion(), REQUIRE_PARTICIPANT_LOGINS_SUPPORTED_VERSION) < 0 ? false : true;
		}
		
		public Presentation()
		{
			isStarted = true;
		}
		
		public PresentationSetting getPresentationSetting()
		{
			return presentationSetting;
		}
		
		public void setPresentationSetting(PresentationSetting presentationSetting)
		{
			this.presentationSetting = presentationSetting;
			// The field is assigned before the listener is read, so a null argument stores null
			// and then throws at this call.
			setPresentationListener(presentationSetting.getPresentationListener());
		}
		
		public global::com.garbeno.responsecardsdk.@internal.Question getQuestion()
		{
			return question;
		}
		
		public void setQuestion(global::com.garbeno.responsecardsdk.@internal.Question question)
		{
			this.question = question;
		}
		
		public override void start()
		{
			// Checks the setting before the question, so a presentation missing both throws
			// PresentationSettingMissingException.
			validatePresentation();
			base.start();
		}
		
		public override void stop()
		{
			isStarted = false;
			base.stop();
		}
		
		public void enableParticipantMessages()
		{
			validatePresentationSetting();
			base.enableParticipantMessages(presentationSetting.getReceivers());
		}
		
		public void disableParticipantMessages()
		{
			// Without a setting there are no receivers, so the call is skipped instead of
			// throwing.
			if (presentationSetting != null)
			{
				base.disableParticipantMessages(presentationSetting.getReceivers());
			}
		}
		
		public void enablePresenterCard()
		{
			validatePresentationSetting();
			base.enablePresenterCard(presentationSetting.getReceivers());
		}
		
		public void disablePresenterCard()
		{
			if (presentationSetting != null)
			{
				base.disablePresenterCard(presentationSetting.getReceivers());
			}
		}
		
		public void enableRequireParticipantLogins()
		{
			// Throws when the setting is missing or when any receiver is unsupported. In either
			// case the base method is never called.
			validateParticipantLoginSupport();
			base.enableRequireParticipantLogins(presentationSetting.getReceivers());
		}
		
		public void disableRequireParticipantLogins()
		{
			if (presentationSetting != null)
			{
				base.disableRequireParticipantLogins(presentationSetting.getReceivers());
			}
		}
		
		public bool isRequireParticipantLoginsSupported()
		{
			try
			{
				validateParticipantLoginSupport();
				return true;
			}
			catch (ParticipantLoginsNotSupportedException)
			{
				return false;
			}
		}
	}
}
