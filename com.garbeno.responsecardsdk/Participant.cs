/*
 * Holds a single participant id string, null until set.
 */
using System.Runtime.CompilerServices;

namespace com.garbeno.responsecardsdk
{
	public class Participant : object
	{
		private string id;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public Participant()
		{
		}

		public virtual string getId()
		{
			return id;
		}

		public virtual void setId(string id)
		{
			this.id = id;
		}
	}
}
