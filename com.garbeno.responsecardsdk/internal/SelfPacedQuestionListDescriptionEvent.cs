/*
 * Answers a self-paced device with its question list description. send looks up the question list
 * stored in QUESTION_LIST_MAP under the device's id, and getWriteMessage builds a reply of type
 * 245 from it. send must therefore run first, or questionList is still null.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class SelfPacedQuestionListDescriptionEvent : SelfPacedEvent
	{
		internal SelfPacedQuestionListDescriptionEvent()
		{
		}
		
		private global::com.garbeno.responsecardsdk.selfpaced.QuestionList questionList;
		
		public override void send()
		{
			questionList = (global::com.garbeno.responsecardsdk.selfpaced.QuestionList)global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.QUESTION_LIST_MAP.get(device.getId());
		}
		
		public override byte[] getWriteMessage()
		{
			var message = getSelfPacedResponseMessage(245);
			int highBits = getSettingHighBits(global::com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.RESUME);
			int lowBits = getSettingLowBits();
			// rightPad only lengthens. A 10-character description gains 14 spaces, while a
			// 30-character one stays 30 long. The copy below then takes just the first 24 bytes.
			byte[] description = global::java.lang.String.instancehelper_getBytes(global::org.apache.commons.lang.StringUtils.rightPad(questionList.getDescription(), 24, ' '), global::org.apache.commons.codec.Charsets.US_ASCII);
			message[11] = unchecked((byte)highBits);
			message[12] = unchecked((byte)lowBits);
			global::System.Array.Copy(description, 0, message, 13, 24);
			return message;
		}
	}
}
