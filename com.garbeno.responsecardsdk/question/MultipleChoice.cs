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
		protected internal static new void initializeClass()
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
			global::com.garbeno.responsecardsdk.@internal.BaseMultipleChoice.initializeClass();
		}
	}
}
