/*
 * Decodes a participant message from one or more receiver reports and passes it to a registered
 * listener. A single report carries only a type code in byte 2, and two codes map to a fixed "?"
 * message. A multi-report message needs three kinds of report. The start report holds the text
 * length as four ASCII hex characters at bytes 12–15. The data reports carry 16-byte text chunks
 * from byte 12. The final report holds a checksum at byte 15. The text is accepted only when the
 * low byte of its byte sum matches that checksum. The event never requests a reply write.
 */
using System;

using com.garbeno.responsecardsdk.@internal;
using com.garbeno.responsecardsdk.presentation;
using com.garbeno.responsecardsdk.selfpaced;
using Charsets = org.apache.commons.codec.Charsets;

namespace com.garbeno.responsecardsdk.@internal
{
	
	sealed internal class ParticipantMessageReceivedEvent:ListenerEvent
	{
		public int getTotalLength()
		{
			return totalLength;
		}
		
		public byte getChecksum()
		{
			return checksum;
		}
		
		public System.String getParticipantMessage()
		{
			return participantMessage;
		}
		
		
		private bool validChecksum;
		private bool messageReceived;
		private int totalLength;
		private byte checksum;
		private System.String participantMessage;

        private const System.String QUESTION_MESSAGE = "?";
		
		internal ParticipantMessageReceivedEvent()
		{
			this.validChecksum = false;
			this.messageReceived = false;
		}
		
		private void  parseSingleMessage(byte[] data)
		{
            byte msgType = data[2];

            if (msgType == 107
                || msgType == 113)
            {
                participantMessage = QUESTION_MESSAGE;
                messageReceived = true;
            }
		}

        private void parseMultiMessage(params byte[][] data)
        {
            //Double check that there is more than one message
            if (data.Length > 2 && isStartMessage(data[0]))
            {
                parseStartMessage(data[0]);
                byte[] endMessage = data[(data.Length - 1)];
                if (isFinalMessage(endMessage))
                {
                    parseFinalMessage(endMessage);
                    //Store participant messages in a collection
                    java.util.List participantMessageMessages = new java.util.ArrayList();
                    // Collects only the middle reports, without the start and final ones.
                    for (int i = 1; i < (data.Length - 1); i++)
                    {
                        participantMessageMessages.add(data[i]);
                    }
                    parseParticipantMessageMessages(participantMessageMessages);
                }
            }
        }

        private void parseStartMessage(byte[] data)
        {
            parseLength(data);
        }

        private void parseFinalMessage(byte[] data)
        {
            parseChecksum(data);
        }

        private void parseParticipantMessageMessages(java.util.List data)
        {
            // With a length of "0014", which is 20, the buffer holds two 16-byte chunks, 32 bytes
            // in all. A null result from ordering or size problems fails the checksum, and nothing
            // is delivered.
            byte[] participantMessageBytes = getMultiMessageBytes(data, totalLength, 12, 16);
            //check checksum
            validChecksum = isValidChecksum(participantMessageBytes, checksum);
            //get participant message from data
            parseParticipantMessage(participantMessageBytes);
        }

        private void parseLength(byte[] data)
        {
            data = java.util.Arrays.copyOfRange(data, 12, 16);
            // For example, the ASCII text "001A" gives 26. Characters that are not hex make
            // parseInt throw.
            totalLength = java.lang.Integer.parseInt(java.lang.String.newhelper(data, Charsets.US_ASCII), 16);
        }

        private void parseChecksum(byte[] data)
        {
            checksum = data[15];
        }
		
		private void  parseParticipantMessage(byte[] data)
		{
			if (validChecksum)
			{
				// trim strips the zero padding left in the last chunk, along with surrounding
				// spaces.
				participantMessage = java.lang.String.instancehelper_trim(java.lang.String.newhelper(data, Charsets.US_ASCII));
				messageReceived = true;
			}
		}
		
		override public void  parse(params byte[][] messageParts)
		{
            // The device always comes from the first report, whether the message is single or
            // multi-part.
            base.parse(messageParts[0]);

            if (messageParts.Length == 1)
            {
                parseSingleMessage(messageParts[0]);
            }
            else
            {
                parseMultiMessage(messageParts);
            }
		}
		
		override public void  send()
		{
			if (messageReceived)
			{
				PresentationListener presentationListener = HidReceiver.getPresentationListener();
				SelfPacedListener selfPacedListener = HidReceiver.getSelfPacedListener();

                // A presentation listener takes precedence. The self-paced listener is notified
                // only when no presentation listener is registered.
                if (presentationListener != null)
				{
					presentationListener.participantMessageReceivedEvent(device, participantMessage);
				}
				//else if it is a self paced device send to listener
				else if (selfPacedListener != null)
				{
					selfPacedListener.participantMessageReceivedEvent(device, participantMessage);
				}
			}
		}

        public override byte[] getWriteMessage()
        {
            return null;
        }
	}
}
