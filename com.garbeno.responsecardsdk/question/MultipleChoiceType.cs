/*
 * Defines the three answer-labelling constants as Java-style enum objects, each with a name and an
 * ordinal. The static constructor creates each instance once and stores it in a static field. The
 * uppercase properties hand out those same instances, so callers can compare them by reference.
 * values() and valueOf() work over the same set. The multiple-choice question classes store one of
 * these constants and use its ordinal to pick their modes and type codes.
 */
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
		/// <summary>
		/// These fields are internal. Code outside the assembly reaches the instances through the
		/// uppercase properties at the end of the class, which return these same objects.
		/// </summary>
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		internal static MultipleChoiceType alpha;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		internal static MultipleChoiceType numeric;
		
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Public | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Enum)]
		internal static MultipleChoiceType numericZeroBased;
		
		/// <summary>
		/// Holds the instances in ordinal order, so allValues[i].ordinal() equals i for each slot.
		/// </summary>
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
        private MultipleChoiceType(string name, int ordinal) : base(name, ordinal)
        {
            global::System.GC.KeepAlive(this);
        }
		
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(8)]
		public static MultipleChoiceType valueOf(string name)
		{
			// Matches the constant name passed to the constructor, such as "NUMERIC_ZERO_BASED",
			// not the field name numericZeroBased. The Java Enum lookup throws
			// IllegalArgumentException for a name it does not know.
			return (MultipleChoiceType) global::java.lang.Enum.valueOf(global::ikvm.@internal.ClassLiteral<MultipleChoiceType>.Value, name);
		}
        
        /// <summary>
        /// Lists the same names in the same order, so the int values 0, 1 and 2 line up with the
        /// ordinals set in the static constructor.
        /// </summary>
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
            // The array order must match the ordinals. values() copies this array, and the
            // subclasses size their switch tables from its length, so a fourth constant would also
            // need a slot here.
            allValues = new MultipleChoiceType[]{alpha,numeric,numericZeroBased};
        }
        
		/// <summary>
		/// Reading a property first runs the static constructor. The getter returns the stored
		/// instance and never creates a new one.
		/// </summary>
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
