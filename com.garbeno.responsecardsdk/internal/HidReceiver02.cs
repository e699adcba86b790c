/*
 * Builds the command bytes that an RRRF-02 receiver is sent, as overrides of HidReceiver. Most
 * commands are fixed arrays that the static constructor fills once and the getters return as they
 * are. A few are assembled on each call. The unlock command masks three device-ID bytes with
 * random bytes and both keys, then hex-encodes them. Enabling presentation login first draws a new
 * session ID into the inherited sessionId field, which the command then carries. The
 * invalid-responses commands derive their digits from the inherited question and
 * participantMessageEnabled state. Reading is handed to CreateReadMessage02 and
 * ReadMessageParser02, which share the inherited rawQueue and readQueue.
 */
using System;

namespace com.garbeno.responsecardsdk.@internal
{
		internal class HidReceiver02:HidReceiver
		{
			public HidReceiver02(com.codeminders.hidapi.HIDDevice hidDevice):base(hidDevice)
			{
			}
			
			internal const int VID = 1240;
			
			internal const int PID = 65199;
			
			private static readonly org.slf4j.Logger LOGGER;
			
			private const string MODEL = "RRRF-02";
			
			/// <summary>
			/// Appended after the answer digits by getValidResponseBytes whenever
			/// participantMessageEnabled is set.
			/// </summary>
			private const char PARTICIPANT_QUESTION_KEY = '?';
			
			/// <summary>
			/// These arrays are returned by the getters without copying, so every caller gets the
			/// same instance.
			/// </summary>
			private static readonly byte[] MESSAGE_LOCK;
			
			private static readonly byte[] MESSAGE_GET_DEVICE_ID;
			
			private static readonly byte[] MESSAGE_UNLOCK;
			
			private static readonly byte[] MESSAGE_GET_VERSION;
			
			private static readonly byte[] MESSAGE_GET_CHANNEL;
			
			private static readonly byte[] MESSAGE_SET_CHANNEL;
			
			private static readonly byte[] MESSAGE_PRESENTATION_MODE;
			
			private static readonly byte[] MESSAGE_START_PRESENTATION;
			
			private static readonly byte[] MESSAGE_STOP_PRESENTATION;
			
			private static readonly byte[] MESSAGE_PRESENTATION_DISABLE_ALL;
			
			private static readonly byte[] MESSAGE_ENABLE_PARTICIPANT_MESSAGE;
			
			private static readonly byte[] MESSAGE_DISABLE_PARTICIPANT_MESSAGE;
			
			private static readonly byte[] MESSAGE_ENABLE_PARTICIPANT_MESSAGE_XR;
			
			private static readonly byte[] MESSAGE_DISABLE_PARTICIPANT_MESSAGE_XR;
			
			private static readonly byte[] MESSAGE_ENABLE_PRESENTER_CARD_MESSAGE;
			
			private static readonly byte[] MESSAGE_DISABLE_PRESENTER_CARD_MESSAGE;
			
			private static readonly byte[] MESSAGE_START_SELF_PACED_LOGINS;
			
			private static readonly byte[] MESSAGE_STOP_SELF_PACED_LOGINS;
			
			private static readonly byte[] MESSAGE_START_SELF_PACED_QUESTIONS;
			
			private static readonly byte[] MESSAGE_STOP_SELF_PACED_QUESTIONS;
			
			private static readonly byte[] MESSAGE_GET_CHANNEL_IN_USE;
			
			/// <summary>
			/// Three-byte masks read only by getUnlockData, which indexes 0 to 2 of each.
			/// </summary>
			private static readonly byte[] SECRET_KEY_1;
			
			private static readonly byte[] SECRET_KEY_2;
			
			/// <summary>
			/// generateSessionId draws IDs from 2 up to 65535 minus 16, that is 2 to 65518
			/// inclusive, so every ID fits in two bytes.
			/// </summary>
			private const int SESSION_ID_RANGE_START = 2;
			
			private const int SESSION_ID_RANGE_END = System.UInt16.MaxValue;
			
			private const int SESSION_ID_RANGE_END_RESERVED = 16;
			
			/// <summary>
			/// Returns 9 bytes as hex text: 3 random bytes, then 3 bytes of deviceId masked with both keys
			/// and both random groups, then 3 more random bytes. That gives 18 ASCII characters. deviceId
			/// must hold at least 3 bytes.
			/// </summary>
			private byte[] getUnlockData(byte[] deviceId)
			{
				// Layout: bytes 0-2 are random group A, bytes 3-5 the masked ID, bytes 6-8 random
				// group B.
				byte[] unlockData = new byte[9];
				java.util.Random random = new java.util.Random();
				// A and B for index i are drawn before the ID byte at i+3 is computed, because
				// both feed into it.
				for (int i = 0; i < 3; i++)
				{
					// The cast keeps only the low 8 bits of each random int.
					unlockData[i] = (byte) unchecked((sbyte) random.nextInt());
					unlockData[i + 6] = (byte) unchecked((sbyte) random.nextInt());
					// First stage: the ID byte XOR key 1 XOR the A byte at the same index.
					unlockData[i + 3] = (byte) (unchecked((sbyte) deviceId[i]) ^ (unchecked((sbyte) SECRET_KEY_1[i]) ^ unchecked((sbyte) unlockData[i])));
					// Second stage adds (key 2 XOR the B byte) and wraps modulo 256 through the
					// byte casts, e.g. 0xF0 plus 0x20 gives 0x10.
					unlockData[i + 3] = (byte) unchecked((sbyte) ((sbyte) unlockData[i + 3] + (unchecked((sbyte) SECRET_KEY_2[i]) ^ unchecked((sbyte) unlockData[i + 6]))));
				}
				// Each byte becomes two hex characters, so the 9 bytes leave as 18 bytes of text.
				return (java.lang.String.instancehelper_getBytes(org.apache.commons.codec.binary.Hex.encodeHexString(unlockData)));
			}
			
			/// <summary>
			/// Stores a fresh random two-byte ID in the inherited sessionId field, replacing any
			/// earlier one; getEnablePresentationLoginMessage calls this on every use.
			/// </summary>
			private void  generateSessionId()
			{
			    int min = SESSION_ID_RANGE_START;
			    int max = SESSION_ID_RANGE_END - SESSION_ID_RANGE_END_RESERVED;  // the top IDs of the range are reserved
			    
				java.util.Random random = new java.util.Random();
				// nextInt(65517) returns 0 to 65516, and adding 2 gives 2 to 65518.
				int id = random.nextInt(max - min) + min; 
				// ByteBuffer writes big-endian, so keeping bytes 2 and 3 leaves the low 16 bits
				// high byte first, e.g. 300 becomes {0x01, 0x2C}.
				sessionId = java.nio.ByteBuffer.allocate(4).putInt(id).array();
				sessionId = java.util.Arrays.copyOfRange(sessionId, 2, 4);
			}
			
			/// <summary>
			/// Returns null when getValidResponseBytes yields no bytes. That happens for a question
			/// of neither handled type when participant messages are off, or for a one-based choice
			/// question with zero choices.
			/// </summary>
			private byte[] getInvalidResponsesMessage(bool enable)
			{
				byte[] message = null;
				byte[] responseBytes = getValidResponseBytes();
				int length = responseBytes.Length;
				if (length > 0)
				{
					// Layout is six header bytes, the response characters, and a closing 3. For a
					// true/false question with participant messages off, the characters are "12",
					// so the message is 10 bytes long.
					byte[] invalidResponsesMessage = new byte[8 + length];
					invalidResponsesMessage[0] = unchecked((byte) 0);
					// Byte 1 holds the total length minus 2, which is 8 in the 10-byte example.
					invalidResponsesMessage[1] = unchecked((byte) unchecked((sbyte) (invalidResponsesMessage.Length - 2)));
					invalidResponsesMessage[2] = unchecked((byte) 2);
					invalidResponsesMessage[3] = unchecked((byte) 112);
					invalidResponsesMessage[4] = unchecked((byte) 100);
					// The flag is sent as ASCII '1' for enable and '0' for disable.
					invalidResponsesMessage[5] = unchecked((byte) (enable?49:48));
					// The count is sent as ASCII '0' plus the count, e.g. '2' for two characters.
					invalidResponsesMessage[6] = unchecked((byte) unchecked((sbyte) (48 + length)));
					java.lang.System.arraycopy(responseBytes, 0, invalidResponsesMessage, 7, length);
					invalidResponsesMessage[invalidResponsesMessage.Length - 1] = unchecked((byte) 3);
					message = invalidResponsesMessage;
				}
				return message;
			}
			
			/// <summary>
			/// Lists as ASCII the digits a participant may answer with for the current question,
			/// plus '?' when participant messages are enabled.
			/// </summary>
			private byte[] getValidResponseBytes()
			{
				java.lang.StringBuilder builder = new java.lang.StringBuilder();
				// start 1 and end 0 leave the loop empty, so any question type not handled below
				// yields no digits.
				int start = 1;
				int end = 0;
				if (question is com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice)
				{
					com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice singleResponseMultipleChoice = ((com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice) question);
					end = singleResponseMultipleChoice.getAnswerChoiceCount();
					// For zero-based numbering the range shifts down by one; 4 choices give "0123"
					// instead of "1234".
					if (singleResponseMultipleChoice.getType() == com.garbeno.responsecardsdk.question.MultipleChoiceType.NUMERIC_ZERO_BASED)
					{
						start = 0;
						end--;
					}
				}
				else if (question is com.garbeno.responsecardsdk.question.TrueFalse)
				{
					// A true/false question accepts the digits 1 and 2.
					end = 2;
				}
				for (int i = start; i <= end; ++i)
				{
					// Only the last digit is kept, so ten one-based choices give "1234567890".
					builder.append(i % 10);
				}
				if (participantMessageEnabled)
				{
					builder.append(PARTICIPANT_QUESTION_KEY);
				}
				return java.lang.String.instancehelper_getBytes(builder.toString(), org.apache.commons.codec.Charsets.US_ASCII);
			}
			
			public override string getModel()
			{
				return MODEL;
			}
			
			protected internal override byte[] getDeviceIdMessage()
			{
				return MESSAGE_GET_DEVICE_ID;
			}
			
			/// <summary>
			/// The reader and the parser are linked through readQueue, and the reader also takes
			/// rawQueue; both come from the base class.
			/// </summary>
			protected internal override CreateReadMessage getCreateReadMessage()
			{
				return new CreateReadMessage02(rawQueue, readQueue, this);
			}
			
			protected internal override ReadMessageParser getReadMessageParser()
			{
				return new ReadMessageParser02(this, readQueue);
			}
			
			protected internal override byte[] getLockMessage()
			{
				return MESSAGE_LOCK;
			}
			
			/// <summary>
			/// Result is the 6-byte header, 18 hex characters and a closing 3, which makes 25
			/// bytes; header byte 1 is 23, the length minus 2.
			/// </summary>
			protected internal override byte[] getUnlockMessage(byte[] deviceId)
			{
				byte[] result;
				try
				{
					java.io.ByteArrayOutputStream ros = new java.io.ByteArrayOutputStream();
					ros.write(MESSAGE_UNLOCK);
					ros.write(getUnlockData(deviceId));
					ros.write(3);
					result = ros.toByteArray();
				}
				catch (java.io.IOException e)
				{
					// An IOException from the stream is logged with the receiver ID and rethrown
					// as an unchecked RuntimeException.
					string message = new java.lang.StringBuilder().append("Unable to unlock receiver. ID: ").append(getId()).toString();
					LOGGER.error(message, e);
					throw new java.lang.RuntimeException(message);
				}
				return result;
			}
			
			protected internal override byte[] getFirmwareVersionMessage()
			{
				return MESSAGE_GET_VERSION;
			}
			
			protected internal override bool is02Receiver()
			{
				return true;
			}
			
			/// <summary>
			/// This model takes no seed; HidReceiver03 overrides this to store one.
			/// </summary>
			internal override void  setSeed(byte[] seed)
			{
				throw new java.lang.RuntimeException("Receiver Model RRRF-02 does not support seed");
			}
			
			protected internal override byte[] getChannelMessage()
			{
				return MESSAGE_GET_CHANNEL;
			}
			
			/// <summary>
			/// The channel leaves as three ASCII digits after the header, then a 3, e.g. 7 as "007"
			/// and 42 as "042"; for 0 to 99 the 9-byte result matches header byte 1 of 7.
			/// </summary>
			protected internal override byte[] getSetChannelMessage(int channel)
			{
				byte[] bytes;
				try
				{
					java.io.ByteArrayOutputStream ros = new java.io.ByteArrayOutputStream();
					ros.write(MESSAGE_SET_CHANNEL);
					ros.write(48);
					// The extra '0' pads one-digit channels so that every channel from 0 to 99
					// takes three characters.
					if (channel < 10)
					{
						ros.write(48);
					}
					ros.write(java.lang.String.instancehelper_getBytes(java.lang.String.valueOf(channel)));
					ros.write(3);
					bytes = ros.toByteArray();
				}
				catch (java.io.IOException e)
				{
					LOGGER.error(e.getMessage(), e);
					throw new java.lang.RuntimeException(e.getMessage());
				}
				return bytes;
			}
			
			protected internal override byte[] getPresentationModeMessage(byte mode, bool status)
			{
				byte[] bytes;
				try
				{
					java.io.ByteArrayOutputStream ros = new java.io.ByteArrayOutputStream();
					ros.write(MESSAGE_PRESENTATION_MODE);
					// The mode goes out as a raw byte. The status flag goes out as ASCII
					// '0' or '1'.
					ros.write(mode);
					ros.write(status?49:48);
					// The closing 3 makes the message 7 bytes, matching the 5 in header byte 1.
					ros.write(3);
					bytes = ros.toByteArray();
				}
				catch (java.io.IOException e)
				{
					LOGGER.error(e.getMessage(), e);
					throw new java.lang.RuntimeException(e.getMessage());
				}
				return bytes;
			}
			
			protected internal override byte[] getStartPresentationMessage()
			{
				return MESSAGE_START_PRESENTATION;
			}
			
			protected internal override byte[] getStopPresentationMessage()
			{
				return MESSAGE_STOP_PRESENTATION;
			}
			
			protected internal override byte[] getDisableAllPresentationMessage()
			{
				return MESSAGE_PRESENTATION_DISABLE_ALL;
			}
			
			protected internal override byte[] getEnableParticipantMessagesMessage()
			{
				return MESSAGE_ENABLE_PARTICIPANT_MESSAGE;
			}
			
			protected internal override byte[] getDisableParticipantMessagesMessage()
			{
				return MESSAGE_DISABLE_PARTICIPANT_MESSAGE;
			}
			
			protected internal override byte[] getEnableParticipantMessageXrMessage()
			{
				return MESSAGE_ENABLE_PARTICIPANT_MESSAGE_XR;
			}
			
			protected internal override byte[] getDisableParticipantMessageXrMessage()
			{
				return MESSAGE_DISABLE_PARTICIPANT_MESSAGE_XR;
			}
			
			protected internal override byte[] getEnablePresenterCardMessage()
			{
				return MESSAGE_ENABLE_PRESENTER_CARD_MESSAGE;
			}
			
			protected internal override byte[] getDisablePresenterCardMessage()
			{
				return MESSAGE_DISABLE_PRESENTER_CARD_MESSAGE;
			}
			
			/// <summary>
			/// Each call draws a new session ID and carries its two bytes in the last two
			/// positions.
			/// </summary>
			protected internal override byte[] getEnablePresentationLoginMessage()
			{
				generateSessionId();
				byte[] result = new byte[]{ unchecked((byte) 0), unchecked((byte) 6), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 64), unchecked((byte) 1), (byte) unchecked((sbyte) sessionId[0]), (byte) unchecked((sbyte) sessionId[1])};
				return result;
			}
			
			protected internal override byte[] getDisablePresentationLoginMessage()
			{
				// Same frame as the enable message, with 0 in place of 1 and fixed bytes where the
				// session ID would go.
				byte[] result = new byte[]{ unchecked((byte) 0), unchecked((byte) 6), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 64), unchecked((byte) 0), unchecked((byte) 32), unchecked((byte) 32)};
				return result;
			}
			
			protected internal override byte[] getEnableInvalidResponsesMessage()
			{
				return getInvalidResponsesMessage(true);
			}
			
			protected internal override byte[] getDisableInvalidResponsesMessage()
			{
				return getInvalidResponsesMessage(false);
			}
			
			protected internal override byte[] getStartSelfPacedLoginsMessage()
			{
				return MESSAGE_START_SELF_PACED_LOGINS;
			}
			
			protected internal override byte[] getStopSelfPacedLoginsMessage()
			{
				return MESSAGE_STOP_SELF_PACED_LOGINS;
			}
			
			protected internal override byte[] getStartSelfPacedQuestionsMessage()
			{
				return MESSAGE_START_SELF_PACED_QUESTIONS;
			}
			
			protected internal override byte[] getStopSelfPacedQuestionsMessage()
			{
				return MESSAGE_STOP_SELF_PACED_QUESTIONS;
			}
			
			/// <summary>
			/// Writes the channel's low 8 bits into index 5 of the shared static array and returns
			/// that array itself, e.g. 300 is stored as 44. An array returned earlier shows the new
			/// value too.
			/// </summary>
			protected internal override byte[] getChannelInUseMessage(int channel)
			{
				MESSAGE_GET_CHANNEL_IN_USE[5] = unchecked((byte) unchecked((sbyte) channel));
				return MESSAGE_GET_CHANNEL_IN_USE;
			}
			
			/// <summary>
			/// Returns false on this model; HidReceiver03 decides by firmware version.
			/// </summary>
			internal override bool isValidChannelCheckReceiver()
			{
				return false;
			}
			
			static HidReceiver02()
			{
				LOGGER = org.slf4j.LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<HidReceiver02>.Value);
				// In each complete message built here, byte 0 is 0 and byte 1 is the total length
				// minus 2; e.g. MESSAGE_LOCK has 7 bytes and byte 1 is 5. MESSAGE_UNLOCK,
				// MESSAGE_SET_CHANNEL and MESSAGE_PRESENTATION_MODE are only headers that their
				// builders complete.
				MESSAGE_LOCK = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 76), unchecked((byte) 5), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_GET_DEVICE_ID = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 67), unchecked((byte) 5), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_UNLOCK = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 23), unchecked((byte) 2), unchecked((byte) 69), unchecked((byte) 23), unchecked((byte) 48)};
				MESSAGE_GET_VERSION = new byte[]{ unchecked((byte) 0), unchecked((byte) 4), unchecked((byte) 2), unchecked((byte) 118), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_GET_CHANNEL = new byte[]{ unchecked((byte) 0), unchecked((byte) 4), unchecked((byte) 2), unchecked((byte) 99), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_SET_CHANNEL = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 7), unchecked((byte) 2), unchecked((byte) 99), unchecked((byte) 48)};
				MESSAGE_PRESENTATION_MODE = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112)};
				MESSAGE_START_PRESENTATION = new byte[]{ unchecked((byte) 0), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 99), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_STOP_PRESENTATION = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 99), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_PRESENTATION_DISABLE_ALL = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 51), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_ENABLE_PARTICIPANT_MESSAGE = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) unchecked((sbyte) 128)), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_DISABLE_PARTICIPANT_MESSAGE = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) unchecked((sbyte) 128)), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_ENABLE_PARTICIPANT_MESSAGE_XR = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 113), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_DISABLE_PARTICIPANT_MESSAGE_XR = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 113), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_ENABLE_PRESENTER_CARD_MESSAGE = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 112), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_DISABLE_PRESENTER_CARD_MESSAGE = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 112), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_START_SELF_PACED_LOGINS = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 118), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_STOP_SELF_PACED_LOGINS = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) 118), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_START_SELF_PACED_QUESTIONS = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) unchecked((sbyte) 130)), unchecked((byte) 49), unchecked((byte) 3)};
				MESSAGE_STOP_SELF_PACED_QUESTIONS = new byte[]{ unchecked((byte) unchecked((sbyte) 0)), unchecked((byte) 5), unchecked((byte) 2), unchecked((byte) 112), unchecked((byte) unchecked((sbyte) 130)), unchecked((byte) 48), unchecked((byte) 3)};
				MESSAGE_GET_CHANNEL_IN_USE = new byte[]{ unchecked((byte) 0), unchecked((byte) 4), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 18), unchecked((byte) 0)};
				// key placeholders
				SECRET_KEY_1 = new byte[]{ unchecked((byte) 0), unchecked((byte) 0), unchecked((byte) 0)};
				SECRET_KEY_2 = new byte[]{ unchecked((byte) 0), unchecked((byte) 0), unchecked((byte) 0)};
			}
		}
}
