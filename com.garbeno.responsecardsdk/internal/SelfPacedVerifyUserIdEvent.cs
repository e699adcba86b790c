/*
 * Checks a participant id sent by a device. parse reads and trims the id from bytes 12 through 26.
 * send asks the self-paced listener whether the participant is valid and stores the answer.
 * getWriteMessage encodes that answer in a type 243 reply, so the calls must come in that order.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class SelfPacedVerifyUserIdEvent : SelfPacedEvent
	{
		internal SelfPacedVerifyUserIdEvent()
		{
		}
		
		private Participant participant;
		
		private bool isValidParticipant;
		
		private void parseUserId(byte[] data)
		{
			participant = new Participant();
			// newhelper is given no charset here, so the bytes are decoded with the platform
			// default charset.
			participant.setId(global::java.lang.String.instancehelper_trim(global::java.lang.String.newhelper(global::java.util.Arrays.copyOfRange(data, 12, 27))));
		}
		
		public override void parse(params byte[][] data)
		{
			byte[] message = data[0];
			base.parse(message);
			parseUserId(message);
		}
		
		public Participant getParticipant()
		{
			return participant;
		}
		
		public override void send()
		{
			isValidParticipant = HidReceiver.getSelfPacedListener().isValidParticipant(device, participant);
		}
		
		public override byte[] getWriteMessage()
		{
			var message = getSelfPacedResponseMessage(243);
			// isValidParticipant stays false if send was not called first.
			int highBits = getSettingHighBits(isValidParticipant);
			int lowBits = getSettingLowBits();
			message[11] = unchecked((byte)highBits);
			message[12] = unchecked((byte)lowBits);
			return message;
		}
	}
}
