/*
 * Turns HID receiver report messages into SDK events and updates to the receiver's state.
 * parseMessages is the entry point. A single message is dispatched on byte 1 and then on byte 2,
 * while a batch of several messages is dispatched on byte 2 of its first message. Handlers either
 * build a Response and queue a ResponseReceivedEvent, wrap the raw bytes in a self-paced or
 * listener event that parses them itself, or set values such as channel, id and firmware version
 * on the shared hidReceiver. Response handling reads the receiver's current question and session
 * id, so the result depends on what was set there before the message arrived.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	#region Imports
	
	using Arrays = java.util.Arrays;
	using Character = java.lang.Character;
	using Integer = java.lang.Integer;
	using StringBuilder = java.lang.StringBuilder;
	using Device = com.garbeno.responsecardsdk.Device;
	using Participant = com.garbeno.responsecardsdk.Participant;
	using Response = com.garbeno.responsecardsdk.Response;
	using MultipleChoiceType = com.garbeno.responsecardsdk.question.MultipleChoiceType;
	using MultipleResponseMultipleChoice = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice;
	using Hex = org.apache.commons.codec.binary.Hex;
	using Logger = org.slf4j.Logger;
	using LoggerFactory = org.slf4j.LoggerFactory;
	using Iterator = java.util.Iterator;
	using List = java.util.List;
	using BlockingQueue = java.util.concurrent.BlockingQueue;
	
	#endregion
	internal class ReadMessageParser02:ReadMessageParser
	{
		/// <summary>
		/// A 12-byte single-response (0x6B) message with 0x3F at index 10 is treated as a
		/// participant question rather than an answer, and parseDeviceSingleResponse uses this to
		/// reroute it.
		/// </summary>
		protected internal virtual bool isParticipantQuestionResponse(byte[] data)
		{
			return data[2] == 0x6B && data.Length == 12 && data[10] == 0x3F;
		}
		
		#region Constructors
		
		internal ReadMessageParser02(HidReceiver hidReceiver, BlockingQueue readMessageQueue):base(hidReceiver, readMessageQueue)
		{
		}
		#endregion

		#region Utilities
		
		/// <summary>
		/// Byte 1 selects the family: 0x02 goes through the full serial dispatch and 0x04 goes
		/// straight to single-message handling; any other value is dropped without effect.
		/// </summary>
		private void  parseMessage(byte[] data)
		{
			byte messageType = data[1];
			switch (messageType)
			{
				
				
				case 0x02:
					processSerialMessage(data);
					break;
				
				
				case 0x04:
					processSingleMessage(data);
					break;
				
			}
		}
		
		/// <summary>
		/// Only the first message's byte 2 decides how the whole batch is handled, and unmatched
		/// values drop the batch. Essay batches stay a List because parseEssayMessages walks it
		/// itself, while the rest are copied to arrays for event parsing.
		/// </summary>
		private void  parseMultipleMessages(List messageList, int listSize)
		{
			byte specialField = ((byte[]) messageList.get(0))[2];
			switch (specialField)
			{
				
				
				case 0x80: // participant message
					parseParticipantMessageMessages(convertMessageListToArray(messageList));
					break;
				
				
				case 0x82: // self-paced essay
					parseSelfPacedEssayMessages(convertMessageListToArray(messageList));
					break;
				
				
				case 0x86: // essay
					parseEssayMessages(messageList);
					break;
				
				
				case 0x76: // self paced final send
					parseSelfPacedFinalSendMessages(convertMessageListToArray(messageList));
					break;
				}
		}
		
		/// <summary>
		/// Byte 2 names the message kind, and several codes share a handler. Anything unmatched
		/// falls through to processSingleMessage, which a subclass can override to read its own
		/// layout.
		/// </summary>
		private void  processSerialMessage(byte[] data)
		{
			byte specialField = data[2];
			switch (specialField)
			{
				
				
				case 0x60: // presentation login
					parsePresentationLoginMessage(data);
					break;
				
				
				case 0x61:
				case 0x78: // short answer or numeric response
					parseDeviceShortAnswerOrNumericResponse(data);
					break;
				
				
				case 0x6B:
				case 0x84: // single response
					parseDeviceSingleResponse(data);
					break;
				
				
				case 0x6D:
				case 0x89:
				case 0x8A: // multiple response
					parseDeviceMultiResponse(data);
					break;
				
				
				case 0x70: // presenter card
					parsePresenterCardData(data);
					break;
				
				
				case 0x71: // participant message
					parseParticipantMessageMessages(new byte[][] {data});
					break;
				
				
				case 0x72: // channel
					// The parsed channel is written straight to the receiver; a non-numeric
					// channel field makes Integer.parseInt throw NumberFormatException.
					hidReceiver.setChannelInternally(parseChannel(data));
					break;
				
				
				case 0x76: // self paced final send
					parseSelfPacedFinalSendMessages(new byte[][] {data});
					break;
				
				
				case 0x81: // self-paced message
					parseSelfPacedMessage(data);
					break;
				
				
				case 0x82: // self paced response
					parseSelfPacedResponse(data);
					break;
				
				
				case 0x87: // self paced question block
					parseSelfPacedQuestionBlock(data);
					break;
				
				
				default: 
					processSingleMessage(data);
					break;
				
			}
		}
		
		protected internal virtual void  processSingleMessage(byte[] data)
		{
			// Byte 2 is cast to sbyte so the cases compare signed values; both codes here are
			// below 0x80, so the cast leaves them unchanged.
			sbyte messageType = (sbyte) (data[2]);
			switch (messageType)
			{
				
				
				case (sbyte) (0x43): // Request Response Device Info
					// Bytes 4 to 6 become the receiver id as six lowercase hex digits, e.g. 0A 1B
					// 2C gives "0a1b2c".
					hidReceiver.setId(Hex.encodeHexString(Arrays.copyOfRange(data, 4, 7)));
					break;
				
				
				case (sbyte) (0x7A): // Request Firmware Version
					hidReceiver.setFirmwareVersion(parseFirmwareVersion(data));
					break;
				}
		}
		
		protected internal virtual int parseChannel(byte[] data)
		{
			// Bytes 4 to 6 hold the channel as ASCII digits; e.g. '0','2','5' builds "025", which
			// parses to 25.
			data = Arrays.copyOfRange(data, 4, 7);
			StringBuilder dataString = new StringBuilder();
			for (int i = 0; i < data.Length; i++)
			{
				dataString.append((char) (sbyte) data[i]);
			}
			return Integer.parseInt(dataString.toString());
		}
		
		protected internal virtual void  parseDeviceSingleResponse(byte[] data)
		{
			if (isParticipantQuestionResponse(data))
			{
				parseParticipantMessageMessages(new byte[][] {data});
			}
			else
			{
				// getResponseString yields null when no question is active, and queueResponse then
				// drops the message.
				queueResponse(data, getResponseString(data));
			}
		}
		
		protected internal virtual void  parseDeviceMultiResponse(byte[] data)
		{
			queueResponse(data, getPresentationMultiResponse(data));
		}
		
		protected internal virtual void  parseDeviceShortAnswerOrNumericResponse(byte[] data)
		{
			queueResponse(data, getShortAnswerOrNumericResponse(data));
		}
		
		protected internal virtual void  parseSelfPacedMessage(byte[] data)
		{
			// e stays null for an event code not listed below, and sendSelfPacedEvent then
			// discards the message.
			SelfPacedEvent e = null;
			byte selfPacedEventType = data[10];
			switch (selfPacedEventType)
			{
				
				case 0xF1:
					e = new SelfPacedLoginInitiatedEvent();
					break;
				
				
				case 0xF3:
					e = new SelfPacedVerifyUserIdEvent();
					break;
				
				
				case 0xF7:
					e = new SelfPacedInitialMessageEvent();
					break;
				
				
				case 0xF2:
					e = new SelfPacedVerifyVersionEvent();
					break;
				
				
				case 0xF4:
					e = new SelfPacedQuestionCountEvent();
					break;
				
				
				case 0xF5:
					e = new SelfPacedQuestionListDescriptionEvent();
					break;
				
				
				case 0xE2:
					e = new SelfPacedLoginCancelledEvent();
					break;
				
				
				case 0xE3:
					e = new SelfPacedStartingQuestionsEvent();
					break;
				
				
				case 0xE1:
					e = new SelfPacedWaitingToStartEvent();
					break;
				
				
				case 0xF6:
					e = new SelfPacedFinalMessageEvent();
					break;
				}
			sendSelfPacedEvent(e, new byte[][] {data});
		}
		
		protected internal virtual void  parseSelfPacedQuestionBlock(byte[] data)
		{
			SelfPacedQuestionBlockEvent e = new SelfPacedQuestionBlockEvent();
			sendSelfPacedEvent(e, new byte[][] {data});
		}
		
		protected internal virtual void  parseSelfPacedResponse(byte[] data)
		{
			// Parts of a multi-message exchange (start, final or id markers) are skipped here, so
			// only a standalone response becomes an event.
			if (!isMultiMessage(data))
			{
				SelfPacedResponseReceivedEvent e = new SelfPacedResponseReceivedEvent();
				sendSelfPacedEvent(e, new byte[][] {data});
			}
		}
		
		protected internal virtual void  parseSelfPacedFinalSendMessages(params byte[][] data)
		{
			SelfPacedFinalSendEvent e = new SelfPacedFinalSendEvent();
			sendSelfPacedEvent(e, data);
		}
		
		protected internal virtual void  parseParticipantMessageMessages(params byte[][] data)
		{
			// Participant messages are ignored unless the receiver has this feature switched on;
			// presenter-card data below follows the same rule.
			if (hidReceiver.isParticipantMessageEnabled())
			{
				ParticipantMessageReceivedEvent e = new ParticipantMessageReceivedEvent();
				sendListenerEvent(e, data);
			}
		}
		
		protected internal virtual void  parsePresenterCardData(byte[] data)
		{
			if (hidReceiver.isPresenterCardEnabled())
			{
				PresenterCardCommandReceivedEvent e = new PresenterCardCommandReceivedEvent();
				sendListenerEvent(e, new byte[][] {data});
			}
		}
		
		protected internal virtual void  parsePresentationLoginMessage(byte[] data)
		{
			// Login messages only become events while a session id is set, and the event carries
			// that id.
			if (hidReceiver.getSessionId() != null)
			{
				PresentationLoginEvent e = new PresentationLoginEvent();
				e.setSessionId(hidReceiver.getSessionId());
				sendListenerEvent(e, new byte[][] {data});
			}
		}
		
		// Called by method to determine the firmware version from the data and trim it to a 
		// pretty format.
		protected internal virtual System.String parseFirmwareVersion(byte[] data)
		{
			// Bytes 4 and 5 are taken as characters, so '2' and '5' give "2.5".
			StringBuilder buffer = new StringBuilder();
			// Getting each value as a character so don't have to worry about the hex values
			buffer.append((char) (sbyte) (data[4])).append('.');
			buffer.append((char) (sbyte) (data[5]));
			return buffer.toString();
		}
		#endregion

		#region self paced helper functions
		/// <summary>
		/// Rebuilds an essay that is split across a batch. The start message gives the text length
		/// as four ASCII digits in bytes 12 to 15, middle messages carry up to 16 text bytes from
		/// byte 12, and the final message queues the assembled Response.
		/// </summary>
		protected internal virtual void  parseEssayMessages(List messageList)
		{
			StringBuilder essay = new StringBuilder();
			Response response = new Response();
			int messageCount = 0;
			for (Iterator itr = messageList.iterator(); itr.hasNext(); )
			{
				byte[] data = (byte[]) itr.next();
				if (isMultiMessageStartMessage(data))
				{
					messageCount = Integer.parseInt(java.lang.String.newhelper(Arrays.copyOfRange(data, 12, 16)));
				}
				else if (isMultiMessageFinalMessage(data))
				{
					response.setResponse(essay.toString());
					ResponseReceivedEvent e = new ResponseReceivedEvent();
					e.setResponse(response);
					hidReceiver.queueListenerEvent(e);
				}
				else if (messageCount > 16)
				{
					// While more than 16 characters remain, a full 16-byte chunk is taken; e.g. a
					// length of 40 takes 16, then 16, leaving 8 for the last chunk.
					essay.append(java.lang.String.newhelper(Arrays.copyOfRange(data, 12, 28)));
					messageCount -= 16;
				}
				else
				{
					// The last chunk takes only the remaining count, and the device and
					// participant are read from this message.
					essay.append(java.lang.String.newhelper(Arrays.copyOfRange(data, 12, 12 + messageCount)));
					response.setDevice(getResponseDevice(data));
					response.setParticipant(getResponseParticipant(data));
				}
			}
		}
		
		private byte[][] convertMessageListToArray(List messageList)
		{
			// Convert Arraylist to byte[][] array - findbugs 
			// dislikes converting an Arraylist directly into an array
			byte[][] data = new byte[messageList.size()][];
			
			for (int j = 0; j < messageList.size(); j++)
			{
				data[j] = ((byte[]) messageList.get(j));
			}
			return data;
		}
		
		protected internal virtual void  parseSelfPacedEssayMessages(params byte[][] data)
		{
			SelfPacedEssayResponseReceivedEvent e = new SelfPacedEssayResponseReceivedEvent();
			sendSelfPacedEvent(e, data);
		}
		
		private bool isMultiMessageStartMessage(byte[] data)
		{
			// A start message has 0x00 in both byte 10 and byte 11; a final message, checked
			// below, has 0xFF in both.
			return data[10] == 0x00 && data[11] == 0x00?true:false;
		}
		
		private bool isMultiMessageFinalMessage(byte[] data)
		{
			return data[10] == 0xFF && data[11] == 0xFF?true:false;
		}
		#endregion

		#region self paced helpers and common code
		protected internal virtual Device getResponseDevice(byte[] data)
		{
			Device device = new Device();
			// Bytes 4 to 9 are read as a six-character device id string.
			device.setId(java.lang.String.newhelper(Arrays.copyOfRange(data, 4, 10)));
			return device;
		}
		
		protected internal virtual Participant getResponseParticipant(byte[] data)
		{
			Participant participant = null;
			// Only 0x84 single-response messages carry a participant id, in bytes 12 to 26 with
			// padding trimmed; every other type yields null.
			if (data[2] == 0x84)
			{
				participant = new Participant();
				participant.setId(java.lang.String.instancehelper_trim(java.lang.String.newhelper(Arrays.copyOfRange(data, 12, 27))));
			}
			return participant;
		}
		
		private void  sendSelfPacedEvent(SelfPacedEvent e, params byte[][] data)
		{
			// A null event, which comes from an unrecognised code, is dropped; otherwise the event
			// reads the raw messages itself before it is queued.
			if (e != null)
			{
				e.parse(data);
				hidReceiver.queueSelfPacedEvent(e);
			}
		}
		
		private void  sendListenerEvent(ListenerEvent e, params byte[][] data)
		{
			if (e != null)
			{
				e.parse(data);
				hidReceiver.queueListenerEvent(e);
			}
		}
		
		// Checks to see if the message received is one of multiple selfpaced messages.
		protected internal virtual bool isMultiMessageIdMessage(byte[] data)
		{
			// Byte 10 values 0x00 to 0x1F count as id messages; because byte is unsigned, the 0xFF
			// final marker does not match.
			return data[10] < 0x20?true:false;
		}
		#endregion
		
		protected internal virtual System.String getShortAnswerOrNumericResponse(byte[] data)
		{
			// The answer text is the 16 bytes from 12 to 27, trimmed of padding.
			return java.lang.String.instancehelper_trim(java.lang.String.newhelper(Arrays.copyOfRange(data, 12, 28)));
		}
		
		// Called by methods to respectively queue response to the hidreceiver
		private void  queueResponse(byte[] data, System.String response)
		{
			// While a session id is set, messages of 12 bytes or fewer are rejected, as
			// isValidSessionMessage checks.
			if (response != null && isValidSessionMessage(data))
			{
				Response r = new Response();
				r.setDevice(getResponseDevice(data));
				r.setParticipant(getResponseParticipant(data));
				r.setResponse(response);
				ResponseReceivedEvent e = new ResponseReceivedEvent();
				e.setResponse(r);
				hidReceiver.queueListenerEvent(e);
				// Runs after the response is queued, so a device not yet marked as logged in makes
				// the receiver enable presentation login.
				checkPresentationLoginStatus(r.getDevice());
			}
		}
		
		// Called by method to get multiresponse data and formats it as a string.
		protected internal virtual System.String getPresentationMultiResponse(byte[] data)
		{
			System.String response = null;
			// With no question, or one that is not multiple choice, the response is discarded.
			if (hidReceiver.getQuestion() is BaseMultipleChoice && isValidMultiResponse(data))
			{
				BaseMultipleChoice bmc = (BaseMultipleChoice) hidReceiver.getQuestion();
				
				//loops through data cutting it short by 0x20 = ' '
				int i = 12;
				StringBuilder multiResponseBuilder = new StringBuilder();
				// Bytes from 12 onward are ASCII digits ending at a space. Each digit is mapped
				// through the question's choices and the results are joined with commas; e.g.
				// '1','3',' ' gives the choices for 1 and 3 as "X,Y".
				for (sbyte dataValue = (sbyte) (data[i++]); dataValue != ' '; dataValue = (sbyte) (data[i++]))
				{
					if (multiResponseBuilder.length() > 0)
					{
						multiResponseBuilder.append(',');
					}
					multiResponseBuilder.append(bmc.getResponse(Character.getNumericValue(dataValue)));
				}
				response = multiResponseBuilder.toString();
			}
			return response;
		}
		
		protected internal virtual System.String getResponseString(byte[] data)
		{
			System.String response = null;
			if (hidReceiver.isQuestion())
			{
				response = getPresentationResponse(data);
			}
			return response;
		}
		
		private bool isValidSessionMessage(byte[] data)
		{
			// True when no session is active, or when the message is longer than 12 bytes.
			return hidReceiver.getSessionId() == null || data.Length > 12?true:false;
		}
		
		private void  checkPresentationLoginStatus(Device device)
		{
			// Login is enabled when a session exists and the device's entry in the shared
			// login-status map is not Boolean.TRUE, which includes a device with no entry at all.
			if (hidReceiver.getSessionId() != null && (object) PresentationLoginEvent.getDeviceLoginStatus().get(device.getId()) != (object) java.lang.Boolean.TRUE)
			{
				hidReceiver.enablePresentationLogin();
			}
		}
		
		protected internal virtual System.String getPresentationResponse(byte[] data)
		{
			// Callers reach this only when a question is active, and the cast requires it to be a
			// multiple-choice question.
			BaseMultipleChoice bmc = (BaseMultipleChoice) hidReceiver.getQuestion();
			
			// 29-byte messages keep the answer at byte 27 and all others at byte 10.
			// Character.getNumericValue turns '3' into 3 and 'A' to 'Z' into 10 to 35, and that
			// number selects the choice.
			int dataPosition = data.Length == 29 ? 27 : 10;
			int dataValue = Character.getNumericValue((int) (sbyte) data[dataPosition]);
			System.String response = bmc.getResponse(dataValue);
			
			return response;
		}
		
		private bool isValidMultiResponse(byte[] data)
		{
			bool valid = true;
			if (data[2] == 0X6D)
			{
				// response type 0x6D is a multiple response
				MultipleResponseMultipleChoice question = hidReceiver.getQuestion() as MultipleResponseMultipleChoice;
				// Type 0x6D counts only when the current question is a multiple-response one that is
				// zero-based numeric and allows duplicates. Other multi-response types always pass.
				valid = question != null && question.getType() == MultipleChoiceType.NUMERIC_ZERO_BASED && question.isAllowDuplicates() ? true : false;
			}
			return valid;
		}

		
		#region message categorization
		// Checks to see if the message received falls is one of several selfpaced messages. 
		protected internal virtual bool isMultiMessage(byte[] data)
		{
			// True for final-send (0x76) and essay (0x86) messages, and for 0x82 messages that
			// carry a start, final or id marker; false otherwise.
			return data[2] != 0x76 && data[2] != 0x86 && !(data[2] == 0x82 && (isMultiMessageStartMessage(data) || isMultiMessageFinalMessage(data) || isMultiMessageIdMessage(data)))?false:true;
		}
		
		protected internal override void  parseMessages(List messageList)
		{
			int listSize = messageList.size();
			// A lone message uses the byte-1-then-byte-2 dispatch, and any other list size goes to
			// parseMultipleMessages.
			if (listSize == 1)
			{
				parseMessage((byte[]) messageList.get(0));
			}
			else
			{
				parseMultipleMessages(messageList, listSize);
			}
		}
		#endregion
		
		#region Class Constants
		
		private static readonly Logger LOGGER;
		
		static ReadMessageParser02()
		{
			LOGGER = LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<com.garbeno.responsecardsdk.@internal.ReadMessageParser02>.Value);
		}
		#endregion
	}
}
