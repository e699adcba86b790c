/*
 * Unchecked exception whose parameterless constructor always sets a fixed message: channel check
 * is supported only in 41 channel mode.
 */
namespace com.garbeno.responsecardsdk.receiver
{
	
	[global::System.Serializable]
	public class ChannelCheckNotSupportedException : global::java.lang.RuntimeException
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(11)]
		public ChannelCheckNotSupportedException() : 
			base("Currently only 41 channel mode supports channel check.")
		{
		}
		
		/// <summary>
		/// Lets the runtime rebuild the exception from serialized data.
		/// </summary>
		[global::IKVM.Attributes.HideFromJava]
		protected ChannelCheckNotSupportedException(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}
}
