/*
 * Essay question type that gives the base Question class two fixed values through overrides: a
 * one-element mode array built once in the static constructor, and a constant type byte.
 */
namespace com.garbeno.responsecardsdk.question
{
	
	public sealed class Essay : global::com.garbeno.responsecardsdk.@internal.Question
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] MODES;
		
		
		
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(17)]
		public Essay()
		{
		}
		
		/// <summary>
		/// Returns the shared static array itself, so a caller's writes would affect every Essay.
		/// </summary>
		protected internal override byte[] getModes()
		{
			return MODES;
		}
		
		protected internal override byte getByteValue()
		{
			// The unchecked cast wraps -10 to 246 as an unsigned byte.
			return unchecked((byte)(- 10));
		}
		
		[global::IKVM.Attributes.LineNumberTable(19)]
		static Essay()
		{
			global::com.garbeno.responsecardsdk.question.Essay.MODES = new byte[]
            {
                134
            };
		}
	}
}
