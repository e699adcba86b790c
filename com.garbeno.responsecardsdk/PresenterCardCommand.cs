/*
 * Java-style enum class with seven fixed instances, built once in the static constructor with
 * ordinals 0 to 6. Those ordinals match the nested __Enum values one for one. The instances are
 * exposed through static properties and through values() and valueOf, which is how callers reach
 * them. Identity comparison works because no other instances can be created through the private
 * constructor.
 */
using System;
using System.Runtime.CompilerServices;

namespace com.garbeno.responsecardsdk
{
	[Serializable]
	public sealed class PresenterCardCommand : java.lang.Enum
	{
		internal static PresenterCardCommand startStop;

		internal static PresenterCardCommand back;

		internal static PresenterCardCommand forward;

		internal static PresenterCardCommand programmable1;

		internal static PresenterCardCommand programmable2;

		internal static PresenterCardCommand programmable3;

		internal static PresenterCardCommand showHide;

		private static PresenterCardCommand[] allValues;

		/// <summary>
		/// Passes the name and ordinal to java.lang.Enum, which stores them for name() and
		/// ordinal().
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private PresenterCardCommand(string name, int ordinal) : base(name, ordinal)
		{
		}

		/// <summary>
		/// Returns a clone so callers cannot reorder or replace entries in the shared array.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static PresenterCardCommand[] values() => 
			(PresenterCardCommand[]) allValues.Clone();

		/// <summary>
		/// Looks the name up among this class's constants, so "BACK" gives back. A name that
		/// matches none makes Enum.valueOf throw.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static PresenterCardCommand valueOf(string name) => 
			(PresenterCardCommand) java.lang.Enum.valueOf(ikvm.@internal.ClassLiteral<PresenterCardCommand>.Value, name);

		static PresenterCardCommand()
		{
			startStop = new PresenterCardCommand("START_STOP", 0);
			back = new PresenterCardCommand("BACK", 1);
			forward = new PresenterCardCommand("FORWARD", 2);
			programmable1 = new PresenterCardCommand("PROGRAMMABLE_1", 3);
			programmable2 = new PresenterCardCommand("PROGRAMMABLE_2", 4);
			programmable3 = new PresenterCardCommand("PROGRAMMABLE_3", 5);
			showHide = new PresenterCardCommand("SHOW_HIDE", 6);
			// Array order follows the ordinals, so values()[i] has ordinal i.
			allValues = new PresenterCardCommand[] { startStop, back, forward, programmable1, programmable2, programmable3, showHide };
		}

		public static PresenterCardCommand START_STOP =>
			startStop;

		public static PresenterCardCommand BACK =>
			back;

		public static PresenterCardCommand FORWARD =>
			forward;

		public static PresenterCardCommand PROGRAMMABLE_1 =>
			programmable1;

		public static PresenterCardCommand PROGRAMMABLE_2 =>
			programmable2;

		public static PresenterCardCommand PROGRAMMABLE_3 =>
			programmable3;

		public static PresenterCardCommand SHOW_HIDE =>
			showHide;

		/// <summary>
		/// Plain enum that mirrors the constants. Each value equals the ordinal of the instance
		/// with the same name.
		/// </summary>
		[Serializable]
		public enum __Enum
		{
			START_STOP = 0,
			BACK = 1,
			FORWARD = 2,
			PROGRAMMABLE_1 = 3,
			PROGRAMMABLE_2 = 4,
			PROGRAMMABLE_3 = 5,
			SHOW_HIDE = 6
		}
	}
}
