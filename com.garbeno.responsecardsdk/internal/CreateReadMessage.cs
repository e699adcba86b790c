/*
 * Runs as a background consumer for one HidReceiver, turning raw byte arrays from one blocking
 * queue into ReadMessage objects for a second queue. run keeps taking raw arrays and hands each
 * one to the subclass's createReadMessage. It stops when the receiver reports DISCONNECTED or the
 * thread is interrupted, then counts down the receiver's read/write latch. Subclasses assemble the
 * messages, using getNextRawMessage to pull further fragments, getReadMessage to bundle them and
 * offerReadMessage to publish the result.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using IKVM.Attributes;
	using IKVM.Runtime;
	using java.lang;
	using java.util.concurrent;
	using org.slf4j;
	using System.Runtime.CompilerServices;

	[Implements(new string[]
				  {
					  "java.lang.Runnable", 
					  "com.garbeno.responsecardsdk.internal.MessageProperties"
				  })]
	internal abstract class CreateReadMessage : java.lang.Object, Runnable, MessageProperties
	{
		[Modifiers(Modifiers.Private | Modifiers.Static | Modifiers.Final)]
		private static Logger LOGGER = LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<CreateReadMessage>.Value);

		[Signature("Ljava/util/concurrent/BlockingQueue<[B>;")]
		private BlockingQueue rawQueue;

		[Signature("Ljava/util/concurrent/BlockingQueue<Lcom/garbeno/responsecardsdk/internal/ReadMessage;>;")]
		private BlockingQueue readMessageQueue;

		private com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver;

		// Subclass hook called once for each raw array taken in run; it may pull more arrays
		// itself through getNextRawMessage before publishing.
		protected internal abstract void createReadMessage(byte[] message);

		protected internal abstract void offerReadMessage(byte[] message);

		[MethodImpl(MethodImplOptions.NoInlining)]
		[Signature("(Ljava/util/concurrent/BlockingQueue<[B>;Ljava/util/concurrent/BlockingQueue<Lcom/garbeno/responsecardsdk/internal/ReadMessage;>;Lcom/garbeno/responsecardsdk/internal/HidReceiver;)V")]
		[LineNumberTable(new byte[]
						   {
							   159, 159, 104, 103, 103, 103
						   })]
		internal CreateReadMessage(BlockingQueue rawQueue, BlockingQueue readMessageQueue, com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver)
		{
			this.rawQueue = rawQueue;
			this.readMessageQueue = readMessageQueue;
			this.hidReceiver = hidReceiver;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 167, 210, 255, 19, 73, 226, 57, 129, 130,
										129, 113, 165, 107, 111
									})]
		public virtual void run()
		{
			// The state is checked only between takes; while blocked in take, the loop moves on
			// only when another array arrives or the thread is interrupted.
			while (hidReceiver.getReceiverState() != com.garbeno.responsecardsdk.@internal.ReceiverState.DISCONNECTED)
			{
				try
				{
					createReadMessage((byte[])rawQueue.take());
				}
				catch (InterruptedException)
				{
					// Interruption ends the loop, and the latch is still decremented below.
					break;
				}
				catch (global::System.Exception ex)
				{
					java.lang.Exception e = ByteCodeHelper.MapException<java.lang.Exception>(ex, ByteCodeHelper.MapFlags.None);
					// A null mapping means the exception is not a Java exception, so it is
					// rethrown and ends the thread; Java exceptions are logged and the loop
					// continues with the next array.
					if (e == null)
					{
						throw;
					}
					LOGGER.error(Throwable.instancehelper_getMessage(e), e);
				}
			}
			hidReceiver.decrementReadWriteLatch();
			LOGGER.debug("Create Read Message Thread Terminated!");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 191, 159, 10, 193
									})]
		protected internal virtual byte[] getNextRawMessage()
		{
			byte[] result;
			try
			{
				result = (byte[])rawQueue.take();
			}
			catch (global::System.Exception ex)
			{
				// Any Java exception, including interruption, makes this return null, so callers
				// must treat null as no message.
				if (ByteCodeHelper.MapException<java.lang.Exception>(ex, ByteCodeHelper.MapFlags.Unused) == null)
				{
					throw;
				}
				return null;
			}
			return result;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										10, 109
									})]
		protected internal virtual void offerReadMessage(ReadMessage readMessage)
		{
			// offer does not block, unlike take on the raw queue.
			readMessageQueue.offer(readMessage);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										15, 134, 144, 9, 230, 69
									})]
		protected internal virtual ReadMessage getReadMessage(params byte[][] messages)
		{
			com.garbeno.responsecardsdk.@internal.ReadMessage readMessage = new com.garbeno.responsecardsdk.@internal.ReadMessage();
			int i = 0;
			while (true)
			{
				if (i >= messages.Length)
				{
					break;
				}
				// Fragments are appended in argument order; passing no arguments yields an empty
				// ReadMessage.
				readMessage.addMessage(messages[i], false);
				i++;
			}
			return readMessage;
		}

		[LineNumberTable(10)]
		static CreateReadMessage()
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
