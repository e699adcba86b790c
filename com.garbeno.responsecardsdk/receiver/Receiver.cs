/*
 * Declares receiver queries for model, firmware, ID and channel, plus a channel setter.
 */
namespace com.garbeno.responsecardsdk.receiver
{
	public interface Receiver
	{
		string getModel();
		string getFirmwareVersion();
		string getId();
		int getChannel();
		void setChannel(int channel);
		bool isCurrentChannelInUse();
		bool isChannelInUseSupported();
	}
}
