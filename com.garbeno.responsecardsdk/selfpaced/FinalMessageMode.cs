/*
 * Defines the three final-message modes as java.lang.Enum objects. The static constructor creates
 * one shared instance for each name, with ordinals 0 to 2. values lists them and valueOf looks one
 * up by name.
 */
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	[System.Serializable]
	public sealed class FinalMessageMode : Enum
	{
		internal static FinalMessageMode off;

		internal static FinalMessageMode onWithPrompt;

		internal static FinalMessageMode onWithoutPrompt;

		private static FinalMessageMode[] allValues;

		static FinalMessageMode()
		{
			off = new FinalMessageMode("OFF", 0);
			onWithPrompt = new FinalMessageMode("ON_WITH_PROMPT", 1);
			onWithoutPrompt = new FinalMessageMode("ON_WITHOUT_PROMPT", 2);
			// The order here sets the order that values returns, and it matches the ordinals.
			allValues = new FinalMessageMode[] { off, onWithPrompt, onWithoutPrompt };
		}

		private FinalMessageMode(string name, int ordinal)
			: base(name, ordinal)
		{
		}

		public static FinalMessageMode[] values()
		{
			// Returns a copy, so callers cannot reorder or replace the shared array.
			return (FinalMessageMode[])allValues.Clone();
		}

		public static FinalMessageMode valueOf(string name)
		{
			// Lookup uses the exact constant name, such as ON_WITH_PROMPT. An unknown name makes
			// Enum.valueOf throw IllegalArgumentException.
			return (FinalMessageMode)Enum.valueOf(ikvm.@internal.ClassLiteral<FinalMessageMode>.Value, name);
		}

		public static FinalMessageMode OFF
		{
			get { return off; }
		}

		public static FinalMessageMode ON_WITH_PROMPT
		{
			get { return onWithPrompt; }
		}

		public static FinalMessageMode ON_WITHOUT_PROMPT
		{
			get { return onWithoutPrompt; }
		}

		/// <summary>
		/// Lists the same names in the same order, so each integer value equals the matching
		/// ordinal.
		/// </summary>
		[System.Serializable]
		public enum __Enum
		{
			OFF,
			ON_WITH_PROMPT,
			ON_WITHOUT_PROMPT
		}
	}
}
