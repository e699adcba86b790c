namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Multiple-choice question with a single response. Its type byte carries the number of answer
	/// choices.
	/// </summary>
	public sealed class SingleResponseMultipleChoice : global::com.garbeno.responsecardsdk.question.MultipleChoice
	{
		private int answerChoiceCount;
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] ALPHA_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] ZERO_BASED_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] NUMERIC_MODES;
		/// <summary>
		/// Low-four-bit type codes. Zero-based is 1 and numeric is 2, which is not the order of the
		/// switch cases.
		/// </summary>
		private const byte ALPHA_TYPE_VALUE = 0;
		private const byte ZERO_BASED_TYPE_VALUE = 1;
		private const byte NUMERIC_TYPE_VALUE = 2;
		
		
		
		
		
		
		public int getAnswerChoiceCount()
		{
			return answerChoiceCount;
		}
		
		/// <summary>
		/// Starts with 10 answer choices, the highest the setter allows.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 4, 232, 30, 232, 99, 105 })]
		public SingleResponseMultipleChoice(MultipleChoiceType multipleChoiceType) : 
			base()
		{
			this.answerChoiceCount = 10;
			base.setType(multipleChoiceType);
		}
		
		/// <summary>
		/// Clamps the count to 1..10. For example, 0 becomes 1 and 12 becomes 10. The count must
		/// fit in the high four bits of the type byte.
		/// </summary>
		public void setAnswerChoiceCount(int answerChoiceCount)
		{
			if (answerChoiceCount < 1)
			{
				answerChoiceCount = 1;
			}
			else if (answerChoiceCount > 10)
			{
				answerChoiceCount = 10;
			}
			this.answerChoiceCount = answerChoiceCount;
		}
		
		/// <summary>
		/// Leaves the type unset, so setType must be called before getModes or getByteValue.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 183, 232, 43, 232, 87 })]
		public SingleResponseMultipleChoice() : 
			base()
		{
			this.answerChoiceCount = 10;
		}
		
		/// <summary>
		/// Goes through the setter, so an out-of-range count is clamped, not stored as given.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 18, 105, 105 })]
		public SingleResponseMultipleChoice(MultipleChoiceType multipleChoiceType, int answerChoiceCount) : 
			this(multipleChoiceType)
		{
			this.setAnswerChoiceCount(answerChoiceCount);
		}
		
		/// <summary>
		/// Returns a shared static array. If the type's slot in the switch table was never filled,
		/// it returns an empty array.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 56, 130, 191, 7, 102, 162, 102, 162, 102, 162, 199 })]
        protected internal override byte[] getModes()
        {
            byte[] result;
            switch (SingleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
            {
                case 1:
                    result = com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice.ALPHA_MODES;
                    break;

                case 2:
                    result = com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice.NUMERIC_MODES;
                    break;

                case 3:
                    result = com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice.ZERO_BASED_MODES;
                    break;

                default:
                    result = new byte[0];
                    break;
            }
            return result;
        }
        
        /// <summary>
        /// Switch case 2 (numeric) gives code 2 and case 3 (zero-based) gives code 1. For example,
        /// NUMERIC with 10 choices gives 2 | 160 = 162.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 85, 191, 7, 98, 162, 98, 162, 98, 130, 194 })]
        protected internal override byte getByteValue()
        {
            int typeValue;
            switch (SingleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
            {
                case 1:
                    typeValue = ALPHA_TYPE_VALUE;
                    break;

                case 2:
                    typeValue = NUMERIC_TYPE_VALUE;
                    break;

                case 3:
                    typeValue = ZERO_BASED_TYPE_VALUE;
                    break;

                default:
                    typeValue = ALPHA_TYPE_VALUE;
                    break;
            }
            return (byte)(typeValue | this.answerChoiceCount * 16);
        }
        
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 137, 133, 112, 117 })]
        static SingleResponseMultipleChoice()
        {
            global::com.garbeno.responsecardsdk.question.MultipleChoice.initializeClass();
            SingleResponseMultipleChoice.ALPHA_MODES = new byte[]
            {
            143
        };
            SingleResponseMultipleChoice.ZERO_BASED_MODES = unchecked(new byte[]
            {
                142,
                145
            });
            SingleResponseMultipleChoice.NUMERIC_MODES = new byte[]
            {
                142
            };
        }
        
		/// <summary>
		/// Same ordinal-to-case table as in MultipleResponseMultipleChoice, kept separately for
		/// this class.
		/// </summary>
		[global::IKVM.Attributes.InnerClass(null, (global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Synthetic))]
		[global::IKVM.Attributes.EnclosingMethod("com.garbeno.responsecardsdk.question.SingleResponseMultipleChoice", null, null)]
		[global::IKVM.Attributes.SourceFile("SingleResponseMultipleChoice.java")]
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Super | global::IKVM.Attributes.Modifiers.Synthetic)]
		internal sealed class MultipleChoiceTypeSwitch : global::java.lang.Object
		{		
			[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Synthetic)]
			internal static int[] typeOrdinals;
			
			[global::IKVM.Attributes.LineNumberTable(108)]
			static MultipleChoiceTypeSwitch()
			{	
				typeOrdinals = new int[global::com.garbeno.responsecardsdk.question.MultipleChoiceType.values().Length];
				try
				{
					typeOrdinals[global::com.garbeno.responsecardsdk.question.MultipleChoiceType.alpha.ordinal()] = 1;
				}
				catch (global::System.Exception ex)
				{
					if (global::IKVM.Runtime.ByteCodeHelper.MapException<global::java.lang.NoSuchFieldError>(ex, global::IKVM.Runtime.ByteCodeHelper.MapFlags.Unused) == null)
					{
						throw;
					}
				}
				try
				{
					typeOrdinals[global::com.garbeno.responsecardsdk.question.MultipleChoiceType.numeric.ordinal()] = 2;
				}
				catch (global::System.Exception ex)
				{
					if (global::IKVM.Runtime.ByteCodeHelper.MapException<global::java.lang.NoSuchFieldError>(ex, global::IKVM.Runtime.ByteCodeHelper.MapFlags.Unused) == null)
					{
						throw;
					}
				}
				try
				{
					typeOrdinals[global::com.garbeno.responsecardsdk.question.MultipleChoiceType.numericZeroBased.ordinal()] = 3;
				}
				catch (global::System.Exception ex)
				{
					if (global::IKVM.Runtime.ByteCodeHelper.MapException<global::java.lang.NoSuchFieldError>(ex, global::IKVM.Runtime.ByteCodeHelper.MapFlags.Unused) == null)
					{
						throw;
					}
				}
			}
			
			internal MultipleChoiceTypeSwitch() {}
		}
	}
}
