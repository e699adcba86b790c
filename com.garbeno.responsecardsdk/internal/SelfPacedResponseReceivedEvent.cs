/*
 * Turns a device's answer message into a Response and hands it to the self-paced listener. parse
 * reads the question index from byte 11 and the answer text from bytes 12 through 27. It then
 * takes the matching question from the list stored for the device's id. send passes the result on,
 * so parse must come before send.
 */
using com.garbeno.responsecardsdk.selfpaced;
using StringBuilder = System.Text.StringBuilder;
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class SelfPacedResponseReceivedEvent : SelfPacedEvent
	{
		internal SelfPacedResponseReceivedEvent()
		{
		}
		
		private int questionIndex;
		
		private Response response;
		
		/// <summary>
		/// The trimmed ASCII text is kept as the raw response. For a multiple-choice question, each
		/// digit picks a choice through multipleChoice.getResponse, and several digits are joined
		/// with commas. For example, raw "13" gives getResponse(1) + "," + getResponse(3). Empty
		/// text, or any other question type, keeps the raw text as the response.
		/// </summary>
		protected internal static Response getResponse(byte[] data, Question question)
		{
			string rawResponse = global::java.lang.String.instancehelper_trim(global::java.lang.String.newhelper(data, global::org.apache.commons.codec.Charsets.US_ASCII));
			var result = new Response();
			result.setRawResponse(rawResponse);
			if (!rawResponse.Equals("") && question is BaseMultipleChoice)
			{
				var multipleChoice = (BaseMultipleChoice)question;
				if (rawResponse.Length == 1)
				{
					// A single character goes through parseInt, which throws NumberFormatException
					// if it is not a digit.
					result.setResponse(multipleChoice.getResponse(global::java.lang.Integer.parseInt(rawResponse)));
				}
				else
				{
					var builder = new StringBuilder();
					for (var index = 0; index < result.getRawResponse().Length; index++)
					{
						builder.Append(multipleChoice.getResponse(global::java.lang.Character.getNumericValue(rawResponse[index]))).Append(',');
					}

					// Cuts off the trailing comma left by the loop.
					result.setResponse(builder.ToString().Substring(0, builder.Length-1));
				}
			}
			else
			{
				result.setResponse(rawResponse);
			}

			return result;
		}
		
		private void parseQuestionIndex(byte[] data)
		{
			// One is subtracted because the result is used to index the zero-based question list.
			questionIndex = global::com.garbeno.responsecardsdk.@internal.ListenerEvent.hexByteToInt(data[11]) - 1;
		}
		
		private void parseResponse(byte[] data)
		{
			// copyOfRange with 12 and 28 gives 16 bytes, offsets 12 through 27.
			data = global::java.util.Arrays.copyOfRange(data, 12, 28);
			var questionList = (global::com.garbeno.responsecardsdk.selfpaced.QuestionList)global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.QUESTION_LIST_MAP.get(device.getId());
			// Relies on parseQuestionIndex having already set questionIndex, which parse ensures
			// through its call order.
			response = getResponse(data, (Question)questionList.getQuestions().get(questionIndex));
			response.setDevice(device);
			response.setQuestionIndex(global::java.lang.Integer.valueOf(questionIndex));
		}
		
		public int getQuestionIndex()
		{
			return questionIndex;
		}
		
		public Response getResponse()
		{
			return response;
		}
		
		public override void parse(params byte[][] data)
		{
			byte[] message = data[0];
			base.parse(message);
			parseQuestionIndex(message);
			parseResponse(message);
		}
		
		public override void send()
		{
			HidReceiver.getSelfPacedListener().responseReceivedEvent(response);
		}
	}
}
