/*
 * Collects one response: its text and raw text, the Device and Participant it came with, and a
 * question index. Every field starts null and is filled only through the setters. No setter checks
 * that the fields agree with one another.
 */
using System.Runtime.CompilerServices;
using java.lang;

namespace com.garbeno.responsecardsdk
{
	public sealed class Response : object
	{
		private string response;

		/// <summary>
		/// Kept beside response, so the unprocessed form stays available when both are set.
		/// </summary>
		private string rawResponse;

		private Device device;

		private Participant participant;

		/// <summary>
		/// Boxed Integer, so "no index set" is null and is distinct from index 0.
		/// </summary>
		private Integer questionIndex;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public Response()
		{
		}

		public string getResponse()
		{
			return response;
		}

		public void setResponse(string response)
		{
			this.response = response;
		}

		public string getRawResponse()
		{
			return rawResponse;
		}

		public void setRawResponse(string rawResponse)
		{
			this.rawResponse = rawResponse;
		}

		public Device getDevice()
		{
			return device;
		}

		public void setDevice(Device device)
		{
			this.device = device;
		}

		public Participant getParticipant()
		{
			return participant;
		}

		public void setParticipant(Participant participant)
		{
			this.participant = participant;
		}

		public Integer getQuestionIndex()
		{
			return questionIndex;
		}

		public void setQuestionIndex(Integer questionIndex)
		{
			this.questionIndex = questionIndex;
		}
	}
}
