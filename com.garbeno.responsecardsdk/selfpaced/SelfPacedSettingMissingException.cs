/*
 * The unchecked exception that SelfPaced throws when its setting, its receivers or its listener is
 * missing.
 */
using System.Runtime.Serialization;
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	[System.Serializable]
	public class SelfPacedSettingMissingException : RuntimeException
	{
		public SelfPacedSettingMissingException()
		{
		}

		public SelfPacedSettingMissingException(string message)
			: base(message)
		{
		}

		/// <summary>
		/// Rebuilds the exception from serialized data.
		/// </summary>
		protected SelfPacedSettingMissingException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}
	}
}
