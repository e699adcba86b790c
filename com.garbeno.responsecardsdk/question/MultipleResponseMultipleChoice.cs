namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Multiple-choice question where one keypad entry holds several responses. It may allow the
	/// same choice more than once.
	/// </summary>
	public sealed class MultipleResponseMultipleChoice : global::com.garbeno.responsecardsdk.question.MultipleChoice
	{
		private bool allowDuplicates;
		private int responseCount;
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] ALPHA_ALLOW_DUPLICATES_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] ZERO_BASED_ALLOW_DUPLICATES_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] NUMERIC_ALLOW_DUPLICATES_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] ALPHA_NO_DUPLICATES_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] ZERO_BASED_NO_DUPLICATES_MODES;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] NUMERIC_NO_DUPLICATES_MODES;
		/// <summary>
		/// Type codes for the low four bits of the type byte. Each combination of labelling and
		/// duplicates has its own code.
		/// </summary>
		private const byte ZERO_BASED_ALLOW_DUPLICATES_TYPE_VALUE = 7;

		private const byte NUMERIC_ALLOW_DUPLICATES_TYPE_VALUE = 8;

		private const byte ZERO_BASED_NO_DUPLICATES_TYPE_VALUE = 9;

		private const byte NUMERIC_NO_DUPLICATES_TYPE_VALUE = 10;

		private const byte ALPHA_ALLOW_DUPLICATES_TYPE_VALUE = 11;

		private const byte ALPHA_NO_DUPLICATES_TYPE_VALUE = 12;
		
		
		
		
		
		
		
		public bool isAllowDuplicates()
		{
			return allowDuplicates;
		}
		
		/// <summary>
		/// Starts with a response count of 2, the lowest the setter allows.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 128, 162, 232, 22, 231, 107, 103, 103 })]
        public MultipleResponseMultipleChoice(MultipleChoiceType multipleChoiceType, bool allowDuplicates)
        {
            this.responseCount = 2;
            base.setType(multipleChoiceType);
            this.allowDuplicates = allowDuplicates;
        }
		
		/// <summary>
		/// Clamps the count to 2..10 instead of rejecting it. For example, 0 becomes 2 and 15
		/// becomes 10. The upper limit keeps the count within the four high bits of the type byte.
		/// </summary>
		public void setResponseCount(int responseCount)
		{
			if (responseCount < 2)
			{
				responseCount = 2;
			}
			else if (responseCount > 10)
			{
				responseCount = 10;
			}
			this.responseCount = responseCount;
		}
		
		/// <summary>
		/// Defaults are ALPHA labelling, no duplicates and 2 responses.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 186, 232, 37, 231, 92, 107, 103 })]
        public MultipleResponseMultipleChoice()
        {
            this.responseCount = 2;
            base.setType(com.garbeno.responsecardsdk.question.MultipleChoiceType.ALPHA);
            this.allowDuplicates = false;
        }
		
		public void setAllowDuplicates(bool allowDuplicates)
		{
			this.allowDuplicates = allowDuplicates;
		}
		
		public int getResponseCount()
		{
			return responseCount;
		}
		
		/// <summary>
		/// Returns a shared static array, not a copy. If the type's slot in the switch table was
		/// never filled, it returns an empty array.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 83, 130, 136, 191, 7, 102, 165, 102, 162, 102, 162, 103, 226, 69, 191, 7, 102, 162, 102, 162, 102, 162, 231, 69 })]
        protected internal override byte[] getModes()
        {
            byte[] result;
            if (this.isAllowDuplicates())
            {
                // Maps through the switch table: 1 is alpha, 2 is numeric, 3 is zero-based. These
                // are not the enum ordinals.
                switch (MultipleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
                {
                    case 1:
                        result = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice.ALPHA_ALLOW_DUPLICATES_MODES;
                        break;

                    case 2:
                        result = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice.NUMERIC_ALLOW_DUPLICATES_MODES;
                        break;

                    case 3:
                        result = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice.ZERO_BASED_ALLOW_DUPLICATES_MODES;
                        break;

                    default:
                        result = new byte[0];
                        break;
                }
            }
            else
            {
                switch (MultipleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
                {
                    case 1:
                        result = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice.ALPHA_NO_DUPLICATES_MODES;
                        break;

                    case 2:
                        result = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice.NUMERIC_NO_DUPLICATES_MODES;
                        break;

                    case 3:
                        result = com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice.ZERO_BASED_NO_DUPLICATES_MODES;
                        break;

                    default:
                        result = new byte[0];
                        break;
                }
            }
            return result;
        }
        
        /// <summary>
        /// Packs the type code in the low four bits and the response count in the high four bits.
        /// For example, ALPHA with duplicates and 3 responses gives 11 | 48 = 59. With 10 responses
        /// it gives 11 | 160 = 171.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[] { 160, 72, 136, 191, 7, 99, 162, 98, 162, 98, 162, 99, 226, 69, 191, 7, 99, 162, 99, 162, 99, 162, 227, 69, 142 })]
        protected internal override byte getByteValue()
        {
            int typeValue;
            if (this.isAllowDuplicates())
            {
                switch (MultipleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
                {
                    case 1:
                        typeValue = ALPHA_ALLOW_DUPLICATES_TYPE_VALUE;
                        break;

                    case 2:
                        typeValue = NUMERIC_ALLOW_DUPLICATES_TYPE_VALUE;
                        break;

                    case 3:
                        typeValue = ZERO_BASED_ALLOW_DUPLICATES_TYPE_VALUE;
                        break;

                    // If the type is not in the table, it falls back to the alpha code, 11 with
                    // duplicates or 12 without.
                    default:
                        typeValue = ALPHA_ALLOW_DUPLICATES_TYPE_VALUE;
                        break;
                }
            }
            else
            {
                switch (MultipleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
                {
                    case 1:
                        typeValue = ALPHA_NO_DUPLICATES_TYPE_VALUE;
                        break;

                    case 2:
                        typeValue = NUMERIC_NO_DUPLICATES_TYPE_VALUE;
                        break;

                    case 3:
                        typeValue = ZERO_BASED_NO_DUPLICATES_TYPE_VALUE;
                        break;

                    default:
                        typeValue = ALPHA_NO_DUPLICATES_TYPE_VALUE;
                        break;
                }
            }
            return (byte)(typeValue | this.responseCount * 16);
        }
        
        /// <summary>
        /// Runs the base class's static setup before this class's mode tables are filled.
        /// </summary>
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 138, 165, 117, 122, 117, 112, 117 })]
        static MultipleResponseMultipleChoice()
        {
            global::com.garbeno.responsecardsdk.question.MultipleChoice.initializeClass();
            MultipleResponseMultipleChoice.ALPHA_ALLOW_DUPLICATES_MODES = unchecked(new byte[]
            {
                137,
                146
            });
            MultipleResponseMultipleChoice.ZERO_BASED_ALLOW_DUPLICATES_MODES = unchecked(new byte[]
            {
                138,
                145,
                146
            });
            MultipleResponseMultipleChoice.NUMERIC_ALLOW_DUPLICATES_MODES = unchecked(new byte[]
            {
                138,
                146
            });
            MultipleResponseMultipleChoice.ALPHA_NO_DUPLICATES_MODES = new byte[]
            {
                137
            };
            MultipleResponseMultipleChoice.ZERO_BASED_NO_DUPLICATES_MODES = unchecked(new byte[]
            {
                138,
                145
            });
            MultipleResponseMultipleChoice.NUMERIC_NO_DUPLICATES_MODES = new byte[]
            {
                138
            };
        }
        
		/// <summary>
		/// Switch table from MultipleChoiceType ordinals to case numbers 1..3. Slots that are never
		/// set stay 0 and reach the default branch.
		/// </summary>
		[global::IKVM.Attributes.InnerClass(null, (global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Synthetic))]
		[global::IKVM.Attributes.EnclosingMethod("com.garbeno.responsecardsdk.question.MultipleResponseMultipleChoice", null, null)]
		[global::IKVM.Attributes.SourceFile("MultipleResponseMultipleChoice.java")]
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Super | global::IKVM.Attributes.Modifiers.Synthetic)]
		internal sealed class MultipleChoiceTypeSwitch : global::java.lang.Object
		{		
			[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Synthetic)]
			internal static int[] typeOrdinals;
			
			[global::IKVM.Attributes.LineNumberTable(137)]
			static MultipleChoiceTypeSwitch()
			{	
				// Sized from values(), so one slot per constant. A NoSuchFieldError for a missing
				// constant is swallowed, and any other error is rethrown.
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
