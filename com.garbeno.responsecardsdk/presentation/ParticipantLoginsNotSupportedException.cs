/*
 * Runtime exception that carries the receivers which failed the participant-login check.
 * Presentation.validateParticipantLoginSupport throws it after checking every receiver, so the
 * list holds all failures rather than only the first one.
 */
using System;
namespace com.garbeno.responsecardsdk.presentation
{
	[Serializable]
	public class ParticipantLoginsNotSupportedException : global::java.lang.RuntimeException
	{
		private global::java.util.List unsupportedReceivers;
		
		public ParticipantLoginsNotSupportedException(global::java.util.List unsupportedReceivers)
		{
			this.unsupportedReceivers = unsupportedReceivers;
		}
		
		protected ParticipantLoginsNotSupportedException(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
		
		public virtual global::java.util.List getUnsupportedReceivers()
		{
			return unsupportedReceivers;
		}
		
		public virtual void setUnsupportedReceivers(global::java.util.List unsupportedReceivers)
		{
			this.unsupportedReceivers = unsupportedReceivers;
		}
	}
}
