/*
 * Holds the two lines of a display message. The getters turn an unset or null line into an empty
 * string, so callers never get null back.
 */
using java.lang;

namespace com.garbeno.responsecardsdk.selfpaced
{
	public class DisplayMessage : Object
	{
		public virtual string getTopMessage()
		{
			return (topMessage == null) ? string.Empty : topMessage;
		}

		public virtual string getBottomMessage()
		{
			return (bottomMessage == null) ? string.Empty : bottomMessage;
		}

		public DisplayMessage()
		{
		}

		/// <summary>
		/// Null arguments are stored as given, and the getters replace them.
		/// </summary>
		public DisplayMessage(string topMessage, string bottomMessage)
		{
			this.topMessage = topMessage;
			this.bottomMessage = bottomMessage;
		}

		public virtual void setTopMessage(string topMessage)
		{
			this.topMessage = topMessage;
		}

		public virtual void setBottomMessage(string bottomMessage)
		{
			this.bottomMessage = bottomMessage;
		}

		private string topMessage;

		private string bottomMessage;

		private const string DEFAULT_MESSAGE = "";
	}
}
