/*
 * Unchecked exception reporting that a ResponseCard presentation has no poll question. The
 * parameterless constructor fixes the message, so every instance built that way carries the same
 * text.
 */
namespace com.garbeno.responsecardsdk.presentation
{
	
	[global::System.Serializable]
	public class PresentationQuestionMissingException : global::java.lang.RuntimeException
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(8)]
		public PresentationQuestionMissingException() : 
			base("Poll question has not been added to ResponseCard presentation.")
		{
		}
		
		/// <summary>
		/// Lets the runtime rebuild the exception from serialized data.
		/// </summary>
		[global::IKVM.Attributes.HideFromJava]
		protected PresentationQuestionMissingException(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}
}
