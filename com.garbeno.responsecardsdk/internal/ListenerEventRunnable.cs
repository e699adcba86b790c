/*
 * Consumes a queue of listener events. It dispatches each event through the receiver to the
 * registered listeners and queues any reply bytes the event produces for writing. The loop ends
 * when interrupted, or when the receiver state requests shutdown of this thread and the queue is
 * empty. It then reports its termination to the receiver.
 */
using System;

using Logger = org.slf4j.Logger;
using LoggerFactory = org.slf4j.LoggerFactory;

using com.garbeno.responsecardsdk.@internal;

namespace com.garbeno.responsecardsdk.@internal
{
	
	sealed internal class ListenerEventRunnable : java.lang.Runnable
	{
		private static Logger LOGGER = LoggerFactory.getLogger(typeof(ListenerEventRunnable));
		
		private HidReceiver hidReceiver;
		
		private java.util.concurrent.BlockingQueue queue;
		
		public ListenerEventRunnable(HidReceiver hidReceiver, java.util.concurrent.BlockingQueue queue)
		{
			this.hidReceiver = hidReceiver;
			this.queue = queue;
		}
		
		public void  run()
		{
			
			while (true)
			{
				// Shutdown waits until the queue drains. Because take blocks, an empty queue only
				// exits on the next event or an interrupt.
				if (hidReceiver.getReceiverState() == ReceiverState.SHUTDOWN_RESPONSE_QUEUE_THREAD && queue.size() <= 0)
				{
					break;
				}
				else
				{
					try
					{
						ListenerEvent evt = (ListenerEvent) queue.take();
						HidReceiver.sendListenerEvent(evt);
						byte[] writeMessage = evt.getWriteMessage();
						if (writeMessage != null)
						{
							hidReceiver.queueWriteMessage(writeMessage);
						}
					}
					catch (java.lang.InterruptedException e)
					{
						break;
					}
					catch (System.Exception e)
					{
						// Any other failure is logged and the loop continues, so one bad event
						// does not stop the thread.
						LOGGER.error(e.Message, e);
					}
				}
			}
			hidReceiver.responseThreadTerminated();
			LOGGER.debug("Presentation Response Thread Terminated!");
		}
	}
}
