/*
 * A LinkedBlockingQueue whose byte-array offer wraps each message in a WriteMessage. This stamps
 * the time the message was queued for later logging.
 */
using System;
namespace com.garbeno.responsecardsdk.@internal
{
	[Serializable]
	internal sealed class WriteQueue : global::java.util.concurrent.LinkedBlockingQueue
	{
		internal WriteQueue()
		{
		}
		
		private WriteQueue(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
		
		internal bool offer(byte[] message)
		{
			return base.offer(new WriteMessage(message));
		}
	}
}
