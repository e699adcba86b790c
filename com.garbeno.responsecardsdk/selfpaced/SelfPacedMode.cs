/*
 * Defines four self-paced modes as shared java.lang.Enum instances, created once in the static
 * constructor with ordinals 0 to 3: NEW, RESEND, RESUME and INELIGIBLE. values returns a copy in
 * that order, and valueOf finds a mode by its exact name.
 */
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	[System.Serializable]
	public sealed class SelfPacedMode : Enum
	{
		internal static SelfPacedMode newMode;

		internal static SelfPacedMode resend;

		internal static SelfPacedMode resume;

		internal static SelfPacedMode ineligible;

		private static SelfPacedMode[] allValues;

		static SelfPacedMode()
		{
			// The field is named newMode, but its constant name, used by valueOf, is NEW.
			newMode = new SelfPacedMode("NEW", 0);
			resend = new SelfPacedMode("RESEND", 1);
			resume = new SelfPacedMode("RESUME", 2);
			ineligible = new SelfPacedMode("INELIGIBLE", 3);
			allValues = new SelfPacedMode[] { newMode, resend, resume, ineligible };
		}

		private SelfPacedMode(string name, int ordinal)
			: base(name, ordinal)
		{
		}

		public static SelfPacedMode[] values()
		{
			// Cloning keeps callers from changing the shared order.
			return (SelfPacedMode[])allValues.Clone();
		}

		public static SelfPacedMode valueOf(string name)
		{
			return (SelfPacedMode)Enum.valueOf(ikvm.@internal.ClassLiteral<SelfPacedMode>.Value, name);
		}

		public static SelfPacedMode NEW
		{
			get { return newMode; }
		}

		public static SelfPacedMode RESEND
		{
			get { return resend; }
		}

		public static SelfPacedMode RESUME
		{
			get { return resume; }
		}

		public static SelfPacedMode INELIGIBLE
		{
			get { return ineligible; }
		}

		[System.Serializable]
		public enum __Enum
		{
			/// <summary>
			/// The integer values 0 to 3 line up with the ordinals.
			/// </summary>
			NEW,
			RESEND,
			RESUME,
			INELIGIBLE
		}
	}
}
