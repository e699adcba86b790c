/*
 * Holds the byte values of the response card wire format in one place: framing bytes, command and
 * mode codes, self-paced codes, and byte offsets into a packet. Start/end offset pairs only
 * describe a span, so a field's width is end minus start. A constant declared without a modifier
 * is private, so these can be referenced only inside MessagePropertyConstants itself.
 * MessageProperties declares no members.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	/// <summary>
	/// Empty interface: an implementer gains no members and no constants from it.
	/// </summary>
	public interface MessageProperties
	{
	}

	/// <summary>
	/// The constants of MessageProperties, which an interface cannot hold on net48.
	/// </summary>
	internal static class MessagePropertyConstants
	{
		/// <summary>
		/// HEADER and INDEX_HID_PACKET_SIZE share offset 0, and INDEX_COMMAND (2) and
		/// INDEX_MESSAGE_LENGTH (3) equal INDEX_COMMAND_1 and INDEX_COMMAND_2 further down. Each is
		/// a separate constant, so renumbering one leaves its twin unchanged.
		/// </summary>
		const byte HEADER = 0;
		const byte INDEX_HID_PACKET_SIZE = 0;
		const byte PROTOCOL_INDEX = 1;
		const byte ACK_MESSAGE_SIZE = 2;
		const byte STX = 0x02;
		const byte ETX = 0x03;
		const byte ACK = 0x06;
		const byte NAK = 0x15;

		/// <summary>
		/// 0x10 is 16, the same width as the essay and short-answer spans below: 28 - 12 = 16.
		/// </summary>
		const byte ESSAY_PACKET_SIZE = 0x10;
		const byte INDEX_COMMAND = 2;
		const byte INDEX_START_RECEIVER_ID = 4;
		/// <summary>
		/// Here the receiver ID spans 4 to 7, a width of 3. INDEX_START_GET_RECEIVER_ID and
		/// INDEX_END_GET_RECEIVER_ID span 4 to 8, a width of 4, so the two pairs are not
		/// interchangeable.
		/// </summary>
		const byte INDEX_END_RECEIVER_ID = 7;
		const byte INDEX_GET_VERSION_MAJOR = 4;
		const byte INDEX_GET_VERSION_MINOR = 5;
		const byte INDEX_START_GET_CHANNEL = 4;
		const byte INDEX_END_GET_CHANNEL = 7;
		const byte INDEX_START_DEVICE_ID = 4;
		/// <summary>
		/// The device ID spans 6 bytes, 4 to 10, and ends where the single-response byte and the
		/// first multi-message byte at offset 10 begin.
		/// </summary>
		const byte INDEX_END_DEVICE_ID = 10;
		const byte INDEX_SINGLE_RESPONSE = 10;
		const byte INDEX_START_MULTI_MESSAGE_1 = 10;
		const byte INDEX_START_MULTI_MESSAGE_2 = 11;
		/// <summary>
		/// Every 4-byte length field here runs from 12 to 16: essay size, participant message,
		/// self-paced essay response and final send. Each overlaps the start of a message body at
		/// 12, so the offsets alone cannot tell these readings apart.
		/// </summary>
		const byte INDEX_ESSAY_MESSAGE_SIZE_START = 12;
		const byte INDEX_ESSAY_MESSAGE_SIZE_END = 16;
		const byte INDEX_START_ESSAY_MESSAGE = 12;
		const byte INDEX_END_ESSAY_MESSAGE = 28;
		const byte INDEX_END_SHORT_ANSWER_MESSAGE = 28;
		const byte INDEX_START_SHORT_ANSWER_MESSAGE = 12;
		const byte INDEX_MESSAGE_LENGTH = 3;
		const byte INDEX_MULTI_MESSAGE_ID_START = 10;
		const byte INDEX_MULTI_MESSAGE_ID_END = 12;
		const byte INDEX_PARTICIPANT_MESSAGE_LENGTH_START = 12;
		const byte INDEX_PARTICIPANT_MESSAGE_LENGTH_END = 16;
		const byte INDEX_PARTICIPANT_MESSAGE_MESSAGE_START = 12;
		/// <summary>
		/// Old session ID, participant ID and session ID all start at 12. Participant ID runs 15
		/// bytes to 27, the same width as the self-paced user ID and version fields.
		/// </summary>
		const byte INDEX_PRESENTATION_LOGIN_OLD_SESSION_ID_START = 12;
		const byte INDEX_PRESENTATION_LOGIN_PARTICIPANT_ID_START = 12;
		const byte INDEX_PRESENTATION_LOGIN_PARTICIPANT_ID_END = 27;
		const byte INDEX_PRESENTATION_LOGIN_VALID = 11;
		const byte INDEX_PRESENTATION_LOGIN_SESSION_ID_START = 12;
		const byte INDEX_SELF_PACED_SUB_COMMAND = 10;
		/// <summary>
		/// These self-paced fields sit back to back, each end equal to the next start: battery
		/// 12–14 (2 bytes), last token 14–20 (6), software version 20–23 (3), language 23–26 (3).
		/// </summary>
		const byte INDEX_SELF_PACED_BATTERY_LEVEL_START = 12;
		const byte INDEX_SELF_PACED_BATTERY_LEVEL_END = 14;
		const byte INDEX_SELF_PACED_LAST_TOKEN_START = 14;
		const byte INDEX_SELF_PACED_LAST_TOKEN_END = 20;
		const byte INDEX_SELF_PACED_SOFTWARE_VERSION_START = 20;
		const byte INDEX_SELF_PACED_SOFTWARE_VERSION_END = 23;
		const byte INDEX_SELF_PACED_LANGUAGE_START = 23;
		const byte INDEX_SELF_PACED_LANGUAGE_END = 26;
		const byte INDEX_SELF_PACED_USER_ID_START = 12;
		const byte INDEX_SELF_PACED_USER_ID_END = 27;
		const byte INDEX_SELF_PACED_TOKEN_START = 13;
		/// <summary>
		/// The initial message halves tile one region. The bottom half starts at 11 and, at its
		/// 16-byte maximum, ends at 27. The top half starts there and runs up to 10 bytes, to 37.
		/// </summary>
		const byte INDEX_SELF_PACED_INITIAL_MESSAGE_BOTTOM_START = 11;
		const byte INDEX_SELF_PACED_INITIAL_MESSAGE_TOP_START = 27;
		const byte INDEX_SELF_PACED_VERSION_START = 12;
		const byte INDEX_SELF_PACED_VERSION_END = 27;
		const byte INDEX_SELF_PACED_QUESTION_COUNT_START = 13;
		const byte INDEX_SELF_PACED_QUESTION_LIST_DESCRIPTION_START = 13;
		const byte INDEX_SELF_PACED_QUESTION_BLOCK_START = 12;
		const byte INDEX_SELF_PACED_QUESTION_RANGE = 12;
		const byte INDEX_SELF_PACED_QUESTION_NUMBER = 11;
		const byte INDEX_SELF_PACED_QUESTION_RESPONSE_START = 12;
		const byte INDEX_SELF_PACED_QUESTION_RESPONSE_END = 28;
		const byte INDEX_SELF_PACED_ESSAY_RESPONSE_LENGTH_START = 12;
		const byte INDEX_SELF_PACED_ESSAY_RESPONSE_LENGTH_END = 16;
		const byte INDEX_SELF_PACED_ESSAY_QUESTION_NUMBER = 16;
		/// <summary>
		/// The final message swaps the halves: the top at 11, up to 16 bytes, reaches 27, and the
		/// bottom at 27, up to 10 bytes, reaches 37.
		/// </summary>
		const byte INDEX_SELF_PACED_FINAL_MESSAGE_BOTTOM_START = 27;
		const byte INDEX_SELF_PACED_FINAL_MESSAGE_TOP_START = 11;
		const byte INDEX_SELF_PACED_FINAL_SEND_LENGTH_START = 12;
		const byte INDEX_SELF_PACED_FINAL_SEND_LENGTH_END = 16;
		const byte INDEX_SELF_PACED_CHECKSUM = 15;
		const byte INDEX_SELF_PACED_RESPONSES_START = 12;
		const byte INDEX_SELF_PACED_RESPONSE_SETTING_HIGH_BITS = 11;
		const byte INDEX_SELF_PACED_RESPONSE_SETTING_LOW_BITS = 12;
		const byte INDEX_SELF_PACED_RESPONSE_FINAL_SEND_IS_VALID = 11;
		const byte INDEX_SELF_PACED_RESPONSE_QUESTION_RANGE = 11;

		const byte PARTICIPANT_MESSAGE_MESSAGE_LENGTH = 16;
		const byte PARTICIPANT_QUESTION_MESSAGE_LENGTH = 12;
		const byte PARTICIPANT_QUESTION_RESPONSE = 63; //? in ASCII

		const byte CHANNEL_IS_IN_USE = (byte)255;

		const byte SELF_PACED_RESPONSE_COMMAND = 84;
		const byte SELF_PACED_RESPONSE_LENGTH = 36;
		const byte SELF_PACED_MAX_SIZE_INITIAL_TOP_MESSAGE = 10;
		const byte SELF_PACED_MAX_SIZE_INITIAL_BOTTOM_MESSAGE = 16;
		const byte SELF_PACED_MAX_SIZE_QUESTION_LIST_DESCRIPTION = 24;
		const byte SELF_PACED_MAX_SIZE_FINAL_TOP_MESSAGE = 16;
		const byte SELF_PACED_MAX_SIZE_FINAL_BOTTOM_MESSAGE = 10;
		const byte SELF_PACED_RESPONSES_LENGTH = 16;
		const byte SELF_PACED_RESPONSE_DELIMITER = 28; //Special Character

		/// <summary>
		/// MODE_SET equals MODE_DISABLE (48) and MODE_GET equals MODE_ENABLE (49), so the byte
		/// alone cannot tell set from disable. The presentation-login switch instead uses 0x01 and
		/// 0x00.
		/// </summary>
		const byte MODE_SET = (byte)48;
		const byte MODE_GET = (byte)49;
		const byte MODE_ENABLE = (byte)49;
		const byte MODE_DISABLE = (byte)48;
		const byte MODE_PARTICIPANT_MESSAGE = (byte)128;
		const byte MODE_PARTICIPANT_MESSAGE_XR = (byte)113;
		const byte MODE_PRESENTER_CARD = (byte)112;
		const byte MODE_INVALID_RESPONSES = (byte)100; // In ASCII this is 'd'
		const byte MODE_PRESENTATION_LOGINS = (byte)64; // In ASCII this is '@'
		const byte MODE_PRESENTATION_LOGINS_ENABLE = 0x01;
		const byte MODE_PRESENTATION_LOGINS_DISABLE = 0x00;

		const byte GET_DEVICE_ID = (byte)'C';
		const byte UNLOCK = (byte)'E';
		const byte LOCK = (byte)'L';

		// Commands
		const byte GET_CHANNEL = (byte)99;
		const byte GET_CHANNEL_RESPONSE = 114; // ASCII value for 'r'

		const byte GET_VERSION = 118; // ASCII value for 'v'
		const byte GET_VERSION_RESPONSE = 122; // ASCII value for 'z'

		/// <summary>
		/// SET_CHANNEL, GET_CHANNEL and COMMAND_PRESENTATION (0x63) all equal 99, so a 99 at a
		/// command offset matches all three names.
		/// </summary>
		const byte SET_CHANNEL = 99; // In ASCII this is 'c'
		const byte PRESENTATION = 0x70; // In ASCII this is 'p'
		const byte COMMAND_PRESENTATION = 0x63;
		const byte PRESENTATION_ALL = 0x33; // In ASCII this is 3
		const byte DEVICE_SINGLE_RESPONSE = 0x6b; // In ASCII this is 'k'
		const byte DEVICE_MULTI_RESPONSE_NUMERIC = (byte)138;
		const byte DEVICE_MULTI_RESPONSE_ALPHA = (byte)137;
		const byte START_MULTI_RESPONSE_1 = 0x00;
		const byte START_MULTI_RESPONSE_2 = 0x01;
		const byte DEVICE_MULTI_RESPONSE_XR = 109; //'m'
		const byte DEVICE_NUMERIC_RESPONSE = 120; // x - ASCII
		const byte SPACE = 0x20;
		const byte ESSAY = (byte) 134;
		const byte MULTIPLE_MESSAGES_START_MESSAGE = 0x00;
		const byte MULTIPLE_MESSAGES_FINAL_MESSAGE = (byte) 0xFF;

		const byte COMMAND_SHORT_ANSWER = 97; // a - ASCII
		const byte COMMAND_PARTICIPANT_ID = 0x84;

		const byte COMMAND_PRESENTATION_LOGINS = 0x60;
		const byte COMMAND_SELF_PACED_LOGINS = 0x76;
		const byte COMMAND_SELF_PACED_QUESTIONS = 0x82;
		const byte SELF_PACED_MESSAGE = (byte)129;
		const byte SELF_PACED_QUESTION_BLOCK = (byte) 135;
		const byte SELF_PACED_RESPONSE = (byte)130;
		const byte SELF_PACED_FINAL_SEND = (byte)118;
		const byte SELF_PACED_LOGIN_INITIATED = (byte)241;
		const byte SELF_PACED_VERIFY_USER_ID = (byte)243;
		const byte SELF_PACED_INITIAL_MESSAGE = (byte)247;
		const byte SELF_PACED_VERIFY_VERSION = (byte)242;
		const byte SELF_PACED_QUESTION_COUNT = (byte)244;
		const byte SELF_PACED_QUESTION_LIST_DESCRIPTION = (byte)245;
		const byte SELF_PACED_WAITING_TO_START = (byte)225;
		const byte SELF_PACED_LOGIN_CANCELLED = (byte)226;
		const byte SELF_PACED_STARTING_QUESTIONS = (byte)227;
		const byte SELF_PACED_FINAL_MESSAGE = (byte)246;

		// Underlying Protocols
		const byte PROTOCOL_PACKET = 0x04;

		const byte INDEX_COMMAND_1 = 2;
		const byte INDEX_COMMAND_2 = 3;
		const byte INDEX_START_GET_RECEIVER_ID = 4;
		/// <summary>
		/// The 4-byte seed, 8 to 12, starts exactly where this receiver ID span ends.
		/// </summary>
		const byte INDEX_END_GET_RECEIVER_ID = 8;
		const byte INDEX_START_SEED = 8;
		const byte INDEX_END_SEED = 12;

		const byte INDEX_ACK = 4;

		/// <summary>
		/// Major, minor and patch occupy consecutive bytes 4, 5 and 6. INDEX_GET_VERSION_MAJOR and
		/// INDEX_GET_VERSION_MINOR repeat the first two.
		/// </summary>
		const byte INDEX_VERSION_MAJOR = 4;
		const byte INDEX_VERSION_MINOR = 5;
		const byte INDEX_VERSION_PATCH = 6;
		const byte INDEX_MULTI_MESSAGE = 12;

		const byte INDEX_VALID_RESPONSES = 7; // valid button starting point (next byte follows with more info)
		const byte INDEX_CHANNEL_IN_USE_CHANNEL = 4;

		const byte COMMAND_1 = 0x00;
		const byte GET_DEVICE_ID_2 = 2;
		const byte GET_VERSION_2 = 4;
		const byte LOCK_2 = 6;
		const byte UNLOCK_2 = 7;
		const byte GET_CHANNEL_IN_USE = 18;
	}
}
