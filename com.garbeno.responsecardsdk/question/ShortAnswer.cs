namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Short-answer question, with a fixed mode and type byte.
	/// </summary>
	public sealed class ShortAnswer : global::com.garbeno.responsecardsdk.@internal.Question
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] MODES;
		
		
		
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(18)]
		public ShortAnswer()
		{
		}
		
		protected internal override byte[] getModes()
		{
			return MODES;
		}
		
		/// <summary>
		/// (byte)-12 is 244 unsigned. No count is packed into this byte.
		/// </summary>
		protected internal override byte getByteValue()
		{
			return unchecked((byte)(- 12));
		}
		
		[global::IKVM.Attributes.LineNumberTable(20)]
		static ShortAnswer()
		{
			global::com.garbeno.responsecardsdk.question.ShortAnswer.MODES = new byte[]
            {
                97
            };
		}
	}
}
