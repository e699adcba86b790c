/*
 * Extends the earlier parser for a receiver whose device-info replies are marked by 0x00 in byte 2
 * and typed by byte 3. It replaces processSingleMessage, which the inherited dispatch calls for
 * unmatched serial messages and for byte-1 0x04 messages, and it formats the firmware version as
 * three numbers. Results are written to the shared hidReceiver: seed, id, lock state, firmware
 * version and the channel-in-use flag.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	#region Imports
	
	using Arrays = java.util.Arrays;
	using StringBuilder = java.lang.StringBuilder;
	using Hex = org.apache.commons.codec.binary.Hex;
	using Logger = org.slf4j.Logger;
	using LoggerFactory = org.slf4j.LoggerFactory;
	using List = java.util.List;
	using BlockingQueue = java.util.concurrent.BlockingQueue;
	
	#endregion
	internal class ReadMessageParser03:ReadMessageParser02
	{
		#region Constructors
		
		internal ReadMessageParser03(HidReceiver hidReceiver, BlockingQueue readMessageQueue):base(hidReceiver, readMessageQueue)
		{
		}
		#endregion

		# region Utilities

		// Formats the firmware version as three dotted numbers, e.g. 1.2.3
		protected internal override System.String parseFirmwareVersion(byte[] data)
		{
			StringBuilder buffer = new StringBuilder();
			// Each byte is read as a signed number, so values above 0x7F appear negative.
			buffer.append((int) (sbyte) (data[4])).append('.');
			buffer.append((int) (sbyte) (data[5])).append('.');
			buffer.append((int) (sbyte) (data[6]));
			return buffer.toString();
		}

		#region processing request device info
		// Parses the return message from the Query Channel In Use request
		private void  parseGetChannelInUseMessage(byte[] data)
		{
			// A byte-4 value of 0x06 leaves the flag unchanged; 0xFF means the channel is in use,
			// and any other value means it is not.
			if (data[4] != 0x06)
			{
				int val = 0;
				if (data[4] == 0xFF)
				{
					val = 1;
				}
				hidReceiver.setChannelInUse(val != 0 ? true : false);
			}
		}

		// Parses info from responses to Request Device Info commands
		protected internal override void  processSingleMessage(byte[] data)
		{
			// Messages whose byte 2 is not 0x00 are ignored.
			if (data[2] == 0x00)
			{
				sbyte messageType = (sbyte) (data[3]);
				switch (messageType)
				{
					
					case 0x02: // Request Response Device Info
						// Bytes 8 to 11 become the seed, and bytes 4 to 7 become the id as eight
						// hex digits.
						hidReceiver.setSeed(Arrays.copyOfRange(data, 8, 12));
						hidReceiver.setId(Hex.encodeHexString(Arrays.copyOfRange(data, 4, 8)));
						break;
					
					
					case 0x06: // misc ack/nak lock
						// A byte 4 of 0x06 reports true for a lock reply and false for an unlock
						// reply.
						hidReceiver.lockEvent((data[4] == 0x06)?true:false);
						break;
					
					
					case 0x07: // misc ack/nak unlock
						hidReceiver.lockEvent(!(data[4] == 0x06)?true:false);
						break;
					
					
					case 0x04: // Request Firmware Version
						hidReceiver.setFirmwareVersion(parseFirmwareVersion(data));
						break;
					
					
					case 0x12: // Query Channel In Use
						parseGetChannelInUseMessage(data);
						break;
					}
			}
		}
		#endregion
		private void  processMultipleMessages(List messageList, int listSize)
		{
			// Each message in the list is handled on its own, in list order.
			for (int i = 0; i < listSize; i++)
			{
				processSingleMessage((byte[]) messageList.get(i));
			}
		}
		#endregion

		#region Class Constants
		private static readonly Logger LOGGER;
		
		static ReadMessageParser03()
		{
			LOGGER = LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<com.garbeno.responsecardsdk.@internal.ReadMessageParser03>.Value);
		}
		#endregion
	}
}
