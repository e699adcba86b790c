namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Essay question. It has one fixed mode and a fixed type byte, with no count packed in.
	/// </summary>
	public sealed class Essay : global::com.garbeno.responsecardsdk.@internal.Question
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static byte[] MODES;
		
		
		
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(17)]
		public Essay()
		{
		}
		
		protected internal override byte[] getModes()
		{
			return MODES;
		}
		
		/// <summary>
		/// (byte)-10 is 246 unsigned. Unlike the multiple-choice kinds, no count is ORed into this
		/// byte.
		/// </summary>
		protected internal override byte getByteValue()
		{
			return unchecked((byte)(- 10));
		}
		
		[global::IKVM.Attributes.LineNumberTable(19)]
		static Essay()
		{
			// Single fixed mode value, shared by every Essay instance. getModes hands out this
			// same array.
			global::com.garbeno.responsecardsdk.question.Essay.MODES = new byte[]
            {
                134
            };
		}
	}
}

namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Base for the multiple-choice kinds. Subclasses choose their modes and type byte from the
	/// MultipleChoiceType set here.
	/// </summary>
	public abstract class MultipleChoice : global::com.garbeno.responsecardsdk.@internal.BaseMultipleChoice
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::System.Runtime.CompilerServices.SpecialName]
		protected internal static void initializeClass()
		{
		}
		
		public virtual MultipleChoiceType getType()
		{
			return type;
		}
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(10)]
		public MultipleChoice()
		{
		}
		
		/// <summary>
		/// Null is not rejected here. Subclasses call ordinal() on the type, so a null type fails
		/// there instead.
		/// </summary>
		public virtual void setType(MultipleChoiceType type)
		{
			this.type = type;
		}
		
		/// <summary>
		/// Runs the base class's static setup before any subclass uses it.
		/// </summary>
		[global::IKVM.Attributes.HideFromJava]
		static MultipleChoice()
		{
			global::com.garbeno.responsecardsdk.@internal.BaseMultipleChoice.y();
		}
	}
}

namespace com.garbeno.responsecardsdk.question
{
	
	/// <summary>
	/// Enum of how answer choices are labelled: letters, numbers, or numbers starting at zero.
	/// </summary>
	[global::System.Serializable]
	[global::IKVM.Attributes.Signature("Ljava/lang/Enum<Lcom/garbeno/responsecardsdk/question/MultipleChoiceType;>;")]
	[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Super | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
	public sealed class MultipleChoiceType : global::java.lang.Enum
	{	
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		internal static MultipleChoiceType alpha;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		internal static MultipleChoiceType numeric;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		internal static MultipleChoiceType numericZeroBased;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Synthetic)]
		private static MultipleChoiceType[] allValues;
		
		
		
		
		
		
		/// <summary>
		/// Returns a fresh copy each call, so callers cannot reorder the shared array.
		/// </summary>
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(8)]
		public static MultipleChoiceType[] values()
		{
			return (MultipleChoiceType[]) allValues.Clone();
		}
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.Signature("()V")]
		[global::IKVM.Attributes.LineNumberTable(8)]
        private MultipleChoiceType(string d, int i) : base(d, i)
        {
            global::System.GC.KeepAlive(this);
        }
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(8)]
		public static MultipleChoiceType valueOf(string name)
		{
			return (MultipleChoiceType) (object) global::java.lang.Enum.valueOf(global::ikvm.@internal.ClassLiteral<MultipleChoiceType>.Value, name);
		}
        
        [global::System.Serializable]
        [global::IKVM.Attributes.HideFromJava]
        public enum __Enum : int
		{
			ALPHA,
			NUMERIC,
			NUMERIC_ZERO_BASED,
		}
        
        /// <summary>
        /// The ordinals 0, 1 and 2 follow the construction order. The switch tables in the
        /// subclasses index by these ordinals.
        /// </summary>
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 155, 240, 69, 240, 69, 240, 49 })]        
        static MultipleChoiceType()
        {
            alpha = new MultipleChoiceType("ALPHA", 0);
            numeric = new MultipleChoiceType("NUMERIC", 1);
            numericZeroBased = new MultipleChoiceType("NUMERIC_ZERO_BASED", 2);
            allValues = new MultipleChoiceType[]{alpha,numeric,numericZeroBased};
        }
        
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		public static MultipleChoiceType ALPHA
		{

			[global::IKVM.Attributes.HideFromJava]
			get
			{	
				return global::com.garbeno.responsecardsdk.question.MultipleChoiceType.alpha;
			}
			
		}
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		public static MultipleChoiceType NUMERIC
		{

			[global::IKVM.Attributes.HideFromJava]
			get
			{	
				return global::com.garbeno.responsecardsdk.question.MultipleChoiceType.numeric;
			}
			
		}
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		public static MultipleChoiceType NUMERIC_ZERO_BASED
		{

			[global::IKVM.Attributes.HideFromJava]
			get
			{	
				return global::com.garbeno.responsecardsdk.question.MultipleChoiceType.numericZeroBased;
			}
			
		}
	}
}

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
            int i = allowDuplicates ? 1 : 0;
            this.responseCount = 2;
            base.setType(multipleChoiceType);
            this.allowDuplicates = ((int)((sbyte)i)) != 0;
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
			int i = allowDuplicates ? 1 : 0;
			this.allowDuplicates = ((int)((sbyte)i)) != 0;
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
            int num;
            if (this.isAllowDuplicates())
            {
                switch (MultipleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
                {
                    case 1:
                        num = 11;
                        break;

                    case 2:
                        num = 8;
                        break;

                    case 3:
                        num = 7;
                        break;

                    // If the type is not in the table, it falls back to the alpha code, 11 with
                    // duplicates or 12 without.
                    default:
                        num = 11;
                        break;
                }
            }
            else
            {
                switch (MultipleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
                {
                    case 1:
                        num = 12;
                        break;

                    case 2:
                        num = 10;
                        break;

                    case 3:
                        num = 9;
                        break;

                    default:
                        num = 12;
                        break;
                }
            }
            // The sbyte casts wrap counts of 8 or more to negative values. The final byte cast
            // restores the same bit pattern, so 171 stays 171.
            int num2 = (sbyte)(num | (sbyte)(this.responseCount * 16));
            return (byte)num2;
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
            int num;
            switch (SingleResponseMultipleChoice.MultipleChoiceTypeSwitch.typeOrdinals[base.getType().ordinal()])
            {
                case 1:
                    num = 0;
                    break;

                case 2:
                    num = 2;
                    break;

                case 3:
                    num = 1;
                    break;

                default:
                    num = 0;
                    break;
            }
            // The sbyte casts wrap counts of 8 or more. The byte cast restores the same bit
            // pattern, so 162 stays 162.
            return (byte)(sbyte)(num | (sbyte)(this.answerChoiceCount * 16));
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
