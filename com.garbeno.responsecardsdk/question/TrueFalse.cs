namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// True/false question, with a fixed mode and type byte.
	/// </summary>
	public sealed class TrueFalse : global::com.garbeno.responsecardsdk.question.MultipleChoice
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] MODES;
		
		
		
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(18)]
		public TrueFalse() : 
			base()
		{
		}
		
		protected internal override byte[] getModes()
		{
			return MODES;
		}
		
		/// <summary>
		/// Only 1 and 2 are valid responses, returned as "1" and "2". Any other index gives null.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(31)]
		protected internal override string getResponse(int index)
		{
			return index != 1 && index != 2 ? null : java.lang.String.valueOf(index);
		}
		
		/// <summary>
		/// (byte)-13 is 243 unsigned. No count is packed into this byte.
		/// </summary>
		protected internal override byte getByteValue()
		{
			return unchecked((byte)(- 13));
		}
		
		[global::IKVM.Attributes.LineNumberTable(20)]
		static TrueFalse()
		{			
			global::com.garbeno.responsecardsdk.question.MultipleChoice.initializeClass();
			global::com.garbeno.responsecardsdk.question.TrueFalse.MODES = new byte[]
            {
                140
            };
		}
	}
}
