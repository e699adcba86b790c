/*
 * Worker loop that takes queued WriteMessages and writes each one to the HID receiver. The loop
 * ends when the receiver state is DISCONNECTED, on an IOException, or on an interrupt. It then
 * counts down the receiver's read/write latch.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class WriteMessageRunnable : global::java.lang.Object, global::java.lang.Runnable
	{
		private static readonly global::org.slf4j.Logger LOGGER;
		
		static WriteMessageRunnable()
		{
			LOGGER = global::org.slf4j.LoggerFactory.getLogger(typeof(WriteMessageRunnable));
		}
		
		internal WriteMessageRunnable(global::java.util.concurrent.BlockingQueue queue, HidReceiver hidReceiver)
		{
			this.queue = queue;
			this.hidReceiver = hidReceiver;
		}
		
		private global::java.util.concurrent.BlockingQueue queue;
		
		private HidReceiver hidReceiver;
		
		public void run()
		{
			while (hidReceiver.getReceiverState() != global::com.garbeno.responsecardsdk.@internal.ReceiverState.DISCONNECTED)
			{
				try
				{
					// take blocks until a message arrives, so the DISCONNECTED check only runs
					// between messages.
					var writeMessage = (WriteMessage)queue.take();
					var message = writeMessage.getMessage();
					hidReceiver.writeHidMessage(message);
					LOGGER.debug(writeMessage.toString());
					continue;
				}
				catch (global::java.io.IOException)
				{
					break;
				}
				catch (global::java.lang.InterruptedException)
				{
					break;
				}
				catch (global::System.Exception exception) when (!(exception is global::java.lang.Error))
				{
					LOGGER.error(global::java.lang.Throwable.instancehelper_getMessage(exception), exception);
				}
			}

			// Reached after the loop condition fails or after a break. A java.lang.Error is not
			// caught, so it leaves run without reaching this line.
			hidReceiver.decrementReadWriteLatch();
			LOGGER.debug("Write Message Thread Terminated!");
		}
	}
}
