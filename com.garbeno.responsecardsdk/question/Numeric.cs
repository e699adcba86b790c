namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Numeric-entry question, with a fixed mode and type byte.
	/// </summary>
	public sealed class Numeric : global::com.garbeno.responsecardsdk.@internal.Question
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] MODES;
		
		
		
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(15)]
		public Numeric()
		{
		}
		
		protected internal override byte[] getModes()
		{
			return MODES;
		}
		
		/// <summary>
		/// (byte)-11 is 245 unsigned. No count is packed into this byte.
		/// </summary>
		protected internal override byte getByteValue()
		{
			return unchecked((byte)(- 11));
		}
		
		[global::IKVM.Attributes.LineNumberTable(17)]
		static Numeric()
		{
			global::com.garbeno.responsecardsdk.question.Numeric.MODES = new byte[]
            {
                120
            };
		}
	}
}
