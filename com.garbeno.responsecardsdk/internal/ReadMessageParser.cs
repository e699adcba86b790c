/*
 * Worker loop that takes ReadMessage batches from a shared blocking queue and hands each batch's
 * message list to parseMessages, which subclasses implement. It keeps running until the receiver
 * reports the parser shutdown state or the thread is interrupted. It then reports its end through
 * the receiver's parser latch. Errors from one batch are logged and do not stop the loop.
 */
using System;
using IKVM.Runtime;
using java.util.concurrent;
using ikvm.@internal;
using global::IKVM.Attributes;
using global::org.slf4j;
namespace com.garbeno.responsecardsdk.@internal
{
	[global::IKVM.Attributes.Implements(new string[]{"java.lang.Runnable", "com.garbeno.responsecardsdk.internal.MessageProperties"})]
    internal abstract class ReadMessageParser : global::java.lang.Object, global::java.lang.Runnable, MessageProperties
	{
		[global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Private | global::IKVM.Attributes.Modifiers.Static | global::IKVM.Attributes.Modifiers.Final)]
		private static global::org.slf4j.Logger LOGGER;

        [global::IKVM.Attributes.Signature("Ljava/util/concurrent/BlockingQueue<Lcom/garbeno/responsecardsdk/internal/ReadMessage" +
			";>;")]
		private global::java.util.concurrent.BlockingQueue readQueue;

		protected internal HidReceiver hidReceiver;

		[global::IKVM.Attributes.Signature("(Ljava/util/List<[B>;)V")]
		protected internal abstract void parseMessages(global::java.util.List messageList);

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.Signature("(Lcom/garbeno/responsecardsdk/internal/HidReceiver;Ljava/util/concurrent/BlockingQue" +
			"ue<Lcom/garbeno/responsecardsdk/internal/ReadMessage;>;)V")]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				159, 159, 104, 103, 103
			})]
        protected internal ReadMessageParser(HidReceiver hidReceiver, global::java.util.concurrent.BlockingQueue readQueue)
		{
			this.readQueue = readQueue;
			this.hidReceiver = hidReceiver;
		}

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				159, 166, 213, 113, 255, 9, 73, 226, 57, 129, 
				130, 129, 113, 165, 107, 111
			})]
		public virtual void run()
		{
			// The state is checked only between batches; take blocks, so a thread waiting on an
			// empty queue sees shutdown only after an item arrives or it is interrupted.
			while (hidReceiver.getReceiverState() != ReceiverState.SHUTDOWN_READ_MESSAGE_PARSER_THREADS)
			{
				try
				{
					ReadMessage readMessage = (ReadMessage)readQueue.take();
					parseMessages(readMessage.getMessages());
				}
				catch (global::java.lang.InterruptedException)
				{
					// An interrupt leaves the loop but still reaches the latch decrement below.
					break;
				}
				catch (Exception ex)
				{
					// Maps the .NET exception to a Java exception; anything that does not map is
					// rethrown, which ends run without decrementing the latch.
					global::java.lang.Exception exception = ByteCodeHelper.MapException<global::java.lang.Exception>(ex, ByteCodeHelper.MapFlags.None);
					if (exception == null)
					{
						throw;
					}
					// Logging and continuing means a malformed batch is skipped, not fatal to the
					// thread.
					LOGGER.error(global::java.lang.Throwable.instancehelper_getMessage(exception), exception);
				}
			}
			hidReceiver.decrementReadMessageParserLatch();
			LOGGER.debug("Read Message Parser Thread Terminated!");
		}

        [global::IKVM.Attributes.LineNumberTable(11)]
		static ReadMessageParser()
		{
			LOGGER = LoggerFactory.getLogger(ClassLiteral<ReadMessageParser>.Value);
		}
	}
}
