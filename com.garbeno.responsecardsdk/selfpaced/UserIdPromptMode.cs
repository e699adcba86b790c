/*
 * Defines three user-ID prompt modes as shared java.lang.Enum instances, created once in the
 * static constructor: OFF (ordinal 0), ON (1) and ON_DEFAULT_PREVIOUS_ID (2). values returns a
 * copy in ordinal order, and valueOf looks a mode up by its exact name.
 */
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	[System.Serializable]
	public sealed class UserIdPromptMode : Enum
	{
		internal static UserIdPromptMode off;

		internal static UserIdPromptMode on;

		internal static UserIdPromptMode onDefaultPreviousId;

		private static UserIdPromptMode[] allValues;

		static UserIdPromptMode()
		{
			off = new UserIdPromptMode("OFF", 0);
			on = new UserIdPromptMode("ON", 1);
			onDefaultPreviousId = new UserIdPromptMode("ON_DEFAULT_PREVIOUS_ID", 2);
			// This array order sets the order that values returns.
			allValues = new UserIdPromptMode[] { off, on, onDefaultPreviousId };
		}

		private UserIdPromptMode(string name, int ordinal)
			: base(name, ordinal)
		{
		}

		public static UserIdPromptMode[] values()
		{
			return (UserIdPromptMode[])allValues.Clone();
		}

		public static UserIdPromptMode valueOf(string name)
		{
			// An unknown name makes Enum.valueOf throw IllegalArgumentException.
			return (UserIdPromptMode)Enum.valueOf(ikvm.@internal.ClassLiteral<UserIdPromptMode>.Value, name);
		}

		public static UserIdPromptMode OFF
		{
			get { return off; }
		}

		public static UserIdPromptMode ON
		{
			get { return on; }
		}

		public static UserIdPromptMode ON_DEFAULT_PREVIOUS_ID
		{
			get { return onDefaultPreviousId; }
		}

		[System.Serializable]
		public enum __Enum
		{
			/// <summary>
			/// The integer values 0 to 2 match the ordinals given above.
			/// </summary>
			OFF,
			ON,
			ON_DEFAULT_PREVIOUS_ID
		}
	}
}
