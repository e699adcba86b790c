/*
 * Collects the raw byte arrays received for one read, stamped with the creation time in
 * milliseconds. It can skip a message that repeats the last kept one, judged by comparing byte 11
 * of the message with a running counter. getMessages returns the live list, not a copy.
 */
using System.Collections.Generic;
using java.util.concurrent;
using com.garbeno.responsecardsdk.@internal;
namespace com.garbeno.responsecardsdk.@internal
{
    [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Super)]
    internal sealed class ReadMessage : global::java.lang.Object
	{
		[global::IKVM.Attributes.Signature("Ljava/util/List<[B>;")]
		private global::java.util.List messages;

		private long createdTime;

		private byte messageCount;

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				159, 155, 232, 61, 199, 107, 107
			})]
        internal ReadMessage()
		{
			// Starts at 0xFF, so after n messages are kept the counter holds n-1, wrapping at 256.
			messageCount = unchecked((byte)-1);
			createdTime = global::java.lang.System.currentTimeMillis();
			messages = new global::java.util.ArrayList();
		}

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				159, 136, 98, 147, 109, 144
			})]
        public void addMessage(byte[] message, bool checkDuplicate)
		{
			// Example with checking on: after two kept messages the counter is 1, so a message
			// whose byte 11 is 1 is dropped and one whose byte 11 is 2 is kept. Both sides are
			// cast to sbyte, so the comparison is over the same 8 bits.
			if (!checkDuplicate || (sbyte)messageCount != (sbyte)message[11])
			{
				messages.add(message);
				messageCount = (byte)(messageCount + 1);
			}
		}

		[global::IKVM.Attributes.Signature("()Ljava/util/List<[B>;")]
		public global::java.util.List getMessages()
		{
			return messages;
		}
	}
}
