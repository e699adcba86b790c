/*
 * Checks a version string sent by a device. parse reads and trims bytes 12 through 26. send asks
 * the self-paced listener whether the version is valid. getWriteMessage puts that result into a
 * type 242 reply at offsets 11 and 12.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class SelfPacedVerifyVersionEvent : SelfPacedEvent
	{
		internal SelfPacedVerifyVersionEvent()
		{
		}
		
		private string version;
		
		private bool isValidVersion;
		
		private void parseVersion(byte[] data)
		{
			version = global::java.lang.String.instancehelper_trim(global::java.lang.String.newhelper(global::java.util.Arrays.copyOfRange(data, 12, 27)));
		}
		
		public override void parse(params byte[][] data)
		{
			byte[] message = data[0];
			base.parse(message);
			parseVersion(message);
		}
		
		public string getVersion()
		{
			return version;
		}
		
		public override void send()
		{
			isValidVersion = HidReceiver.getSelfPacedListener().isValidVersion(device, version);
		}
		
		public override byte[] getWriteMessage()
		{
			var message = getSelfPacedResponseMessage(242);
			// isValidVersion stays false unless send ran before this method.
			int highBits = getSettingHighBits(isValidVersion);
			int lowBits = getSettingLowBits();
			message[11] = unchecked((byte)highBits);
			message[12] = unchecked((byte)lowBits);
			return message;
		}
	}
}
