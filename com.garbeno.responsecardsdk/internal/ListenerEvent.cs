/*
 * Base for events decoded from receiver reports. It takes the sending device from the first report
 * and gives subclasses helpers for payloads that span several reports. In those payloads, bytes
 * 10–11 of each report are a block id. A start report has id bytes 0,0 and a final report has
 * 255,255. getMultiMessageBytes joins fixed-size chunks from the data reports in id order.
 * Subclasses implement send to notify listeners and getWriteMessage to return reply bytes, or null
 * when there is no reply.
 */
using System;

using Hex = org.apache.commons.codec.binary.Hex;
using org.apache.commons.codec;

namespace com.garbeno.responsecardsdk.@internal
{
	
	
	abstract public class ListenerEvent:MessageProperties
	{
		protected internal Device device;
		
		internal ListenerEvent()
		{
		}
		
		abstract public void  send();

		abstract public byte[] getWriteMessage();
		
		private void  parseDevice(byte[] data)
		{
			device = new Device();
			// copyOfRange takes bytes 4 to 9, six bytes, as the device id string.
			device.setId(java.lang.String.newhelper(java.util.Arrays.copyOfRange(data, 4, 10)));
		}
		
		public static int hexByteArrayToInt(byte[] b)
		{
			// Reads the bytes as an unsigned big-endian number via hex text, e.g. {0x01,0x02}
			// gives "0102", which is 258. Four bytes starting at 0x80 or above exceed int range
			// and make parseInt throw.
			return java.lang.Integer.parseInt(Hex.encodeHexString(b), 16);
		}
		
		private int getMultiMessageBytesSize(int totalLength, int sizeHint)
		{
			int messageSize;
			if (totalLength > 0)
				messageSize = (int)System.Math.Ceiling(totalLength / (double)sizeHint) * sizeHint;
			else
				messageSize = sizeHint;
			return messageSize;
		}
		
		virtual protected internal int getMultiMessageMessageId(byte[] b)
		{
			b = java.util.Arrays.copyOfRange(b, 10, 12);
			return hexByteArrayToInt(b);
		}
		
		public static int hexByteToInt(byte b)
		{
			int i = b;
			return i & 0xFF;
		}
		
		virtual public void  parse(params byte[][] data)
		{
			parseDevice(data[0]);
		}
		
		virtual protected internal System.Boolean isStartMessage(byte[] b)
		{
			return (b[10] == 0 && b[11] == 0);
		}
		
		virtual protected internal System.Boolean isFinalMessage(byte[] b)
		{
			return (b[10] == 255 && b[11] == 255);
		}

        virtual protected internal byte[] getMultiMessageBytes(java.util.List data, int totalLength, int start, int sizeHint)
        {
            byte[] responseBytes = new byte[getMultiMessageBytesSize(totalLength, sizeHint)];
            int messageID = 0;
            int responseBytesPosition = 0;
            java.util.Iterator iter = data.iterator();
            while (iter.hasNext())
            {
                byte[] block = (byte[])iter.next();
                int blockID = getMultiMessageMessageId(block);
                // Blocks must arrive with ids 1, 2, 3 and so on. A repeat of the current id is
                // skipped, so ids 1,2,2,3 copy three chunks. A block with id 0 is also skipped.
                if (blockID == messageID + 1)
                {
                    // A block too short to hold a full chunk, or more blocks than the length
                    // allows, makes the whole result null.
                    if (block.Length < start + sizeHint || responseBytesPosition + sizeHint > responseBytes.Length)
                    {
                        responseBytes = null;
                        break;
                    }
                    //Continue adding blocks
                    messageID = blockID;
                    java.lang.System.arraycopy(block, start, responseBytes, responseBytesPosition, sizeHint);
                    responseBytesPosition += sizeHint;
                }
                else if (blockID != messageID)
                {
                    responseBytes = null;
                    break;
                }
            }
            return responseBytes;
        }
		
		virtual protected internal System.Boolean isValidChecksum(byte[] bytes, byte checksum)
		{
			// Only the low 8 bits are compared. For bytes 0x80 and 0x90 the sum is 272, which
			// casts to 16 and so matches a checksum of 0x10. Null input is never valid.
			int checksumNumber = (sbyte) checksum;
			
			System.Boolean valid = false;
			
			if (bytes != null)
			{
				int byteSum = 0;
				for (int i = 0; i < bytes.Length; i++)
				{
					byteSum = byteSum + hexByteToInt(bytes[i]);
				}
				
				if ((sbyte) byteSum == checksumNumber)
				{
					valid = true;
				}
			}
			return valid;
		}
	}
}
