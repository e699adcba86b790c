/*
 * Defines the two keypad input modes, alphanumeric (ordinal 0) and numeric (ordinal 1), as shared
 * java.lang.Enum instances built once in the static constructor. valueOf matches the exact names
 * ALPHA_NUMERIC and NUMERIC.
 */
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	[System.Serializable]
	public sealed class KeypadInputMode : Enum
	{
		internal static KeypadInputMode alphaNumeric;

		internal static KeypadInputMode numeric;

		private static KeypadInputMode[] allValues;

		static KeypadInputMode()
		{
			alphaNumeric = new KeypadInputMode("ALPHA_NUMERIC", 0);
			numeric = new KeypadInputMode("NUMERIC", 1);
			allValues = new KeypadInputMode[] { alphaNumeric, numeric };
		}

		private KeypadInputMode(string name, int ordinal)
			: base(name, ordinal)
		{
		}

		public static KeypadInputMode[] values()
		{
			// Returns a copy, so the shared array cannot be changed through it.
			return (KeypadInputMode[])allValues.Clone();
		}

		public static KeypadInputMode valueOf(string name)
		{
			return (KeypadInputMode)Enum.valueOf(ikvm.@internal.ClassLiteral<KeypadInputMode>.Value, name);
		}

		public static KeypadInputMode ALPHA_NUMERIC
		{
			get { return alphaNumeric; }
		}

		public static KeypadInputMode NUMERIC
		{
			get { return numeric; }
		}

		[System.Serializable]
		public enum __Enum
		{
			/// <summary>
			/// The integer values 0 and 1 line up with the ordinals above.
			/// </summary>
			ALPHA_NUMERIC,
			NUMERIC
		}
	}
}
