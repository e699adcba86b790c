/*
 * Declares a runtime exception whose message is a fixed string about a missing presentation
 * setting; it can be built directly or rebuilt from serialized data.
 */
namespace com.garbeno.responsecardsdk.presentation
{
	
	/// <summary>
	/// Unchecked exception for a presentation started without a PresentationSetting.
	/// </summary>
	[global::System.Serializable]
	public class PresentationSettingMissingException : global::java.lang.RuntimeException
	{
		/// <summary>
		/// Takes no arguments, so every instance made here carries the same message.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(8)]
		public PresentationSettingMissingException() : 
			base("Presentation setting is required for presentation, but none was provided.")
		{
		}
		
		/// <summary>
		/// Rebuilds the exception from serialized data by passing both arguments straight to the
		/// base class.
		/// </summary>
		[global::IKVM.Attributes.HideFromJava]
		protected PresentationSettingMissingException(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}
}
