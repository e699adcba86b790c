/*
 * Turns a zero-based answer index into the label shown for a multiple-choice question. The type
 * field picks one of three labelling schemes. The nested SwitchMap table maps each scheme's enum
 * ordinal to a case number, and getResponse uses that case to choose one of three fixed ten-entry
 * label arrays. In the lettered and one-based schemes, index 0 stands for the tenth label rather
 * than the first.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using IKVM.Attributes;
	using java.lang;
	using System.Runtime.CompilerServices;

	public abstract class BaseMultipleChoice : com.garbeno.responsecardsdk.@internal.Question
	{
		internal sealed class SwitchMap : java.lang.Object
		{
			internal static int[] multipleChoiceTypes;

			static SwitchMap()
			{
				// The table has a slot for every enum constant, so an ordinal with no mapping
				// below stays 0 and matches no case in getResponse, which then returns null.
				multipleChoiceTypes = new int[com.garbeno.responsecardsdk.question.MultipleChoiceType.values().Length];
				// Each mapping is guarded on its own, so a missing constant leaves only its own
				// slot at 0 instead of aborting the whole table.
				try
				{
					multipleChoiceTypes[com.garbeno.responsecardsdk.question.MultipleChoiceType.ALPHA.ordinal()] = 1;
				}
				catch (NoSuchFieldError)
				{
				}
				try
				{
					multipleChoiceTypes[com.garbeno.responsecardsdk.question.MultipleChoiceType.NUMERIC.ordinal()] = 2;
				}
				catch (NoSuchFieldError)
				{
				}
				try
				{
					multipleChoiceTypes[com.garbeno.responsecardsdk.question.MultipleChoiceType.NUMERIC_ZERO_BASED.ordinal()] = 3;
				}
				catch (NoSuchFieldError)
				{
				}
			}
		}

		[Modifiers(Modifiers.Private | Modifiers.Static | Modifiers.Final)]
		private static string[]
			ALPHA_RESPONSES = new string[]
				{
					"J", 
					"A", 
					"B", 
					"C", 
					"D", 
					"E", 
					"F", 
					"G", 
					"H", 
					"I"
				};

		[Modifiers(Modifiers.Private | Modifiers.Static | Modifiers.Final)]
		private static string[]
			NUMERIC_RESPONSES = new string[]
				{
					"10", 
					"1", 
					"2", 
					"3", 
					"4", 
					"5", 
					"6", 
					"7", 
					"8", 
					"9"
				};

		protected internal com.garbeno.responsecardsdk.question.MultipleChoiceType type;

		[Modifiers(Modifiers.Private | Modifiers.Static | Modifiers.Final)]
		private static string[]
			ZERO_BASED_RESPONSES = new string[]
				{
					"0", 
					"1", 
					"2", 
					"3", 
					"4", 
					"5", 
					"6", 
					"7", 
					"8", 
					"9"
				};

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 147,
										136
									})]
		public BaseMultipleChoice()
		{
			// ALPHA is the scheme used until a subclass or caller assigns type.
			type = com.garbeno.responsecardsdk.question.MultipleChoiceType.ALPHA;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 157, 130, 137, 191, 7, 104, 162, 104, 162,
										232, 69
									})]
		protected internal virtual string getResponse(int index)
		{
			string result = null;
			// Only indexes 0 to 9 are mapped, matching the ten-entry arrays; any other index
			// returns null. For example, index 0 gives J, 10 or 0 under the three schemes, and
			// index 3 gives C, 3 or 3.
			if (index >= 0 && index < 10)
			{
				switch (SwitchMap.multipleChoiceTypes[type.ordinal()])
				{
					case 1:
						result = ALPHA_RESPONSES[index];
						break;
					case 2:
						result = NUMERIC_RESPONSES[index];
						break;
					case 3:
						result = ZERO_BASED_RESPONSES[index];
						break;
				}
			}
			return result;
		}

		[LineNumberTable(new byte[]
									{
										159, 151, 127, 62, 127, 62
									})]
		static BaseMultipleChoice()
		{
		}

		/// <summary>
		/// Static initialisation hook: calling it runs the static constructor above.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal static void initializeClass()
		{
		}
	}
}
