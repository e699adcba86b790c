/*
 * Runs as a background reader that polls the HID receiver for raw reports and hands each one to a
 * shared queue for later parsing. Each pass of the loop checks the receiver state, reads with a
 * timeout, trims the data to the length carried in its first byte, logs it as hex and offers it to
 * the queue. An IOException marks the receiver DISCONNECTED, which stops this loop and any other
 * code checking that state; on exit the receiver's read/write latch is decremented.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class ReadRawMessages : java.lang.Object, java.lang.Runnable, global::com.garbeno.responsecardsdk.@internal.MessageProperties
    {
        private static org.slf4j.Logger LOGGER;
        /// <summary>
        /// Receives trimmed messages; the queue is shared with whatever consumes raw messages, so
        /// ownership stays with the caller.
        /// </summary>
        private java.util.Queue rawQueue;
        private global::com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver;
        private const int READ_TIMEOUT = 200;

        internal ReadRawMessages(java.util.Queue rawQueue, global::com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver)
          : base()
        {
            this.rawQueue = rawQueue;
            this.hidReceiver = hidReceiver;
        }

        public void run()
        {
            // One buffer of 65 bytes is reused for every read.
            byte[] buffer = new byte[65];
            java.io.ByteArrayOutputStream stream = new java.io.ByteArrayOutputStream();
            while (true)
            {
                // The state is checked before each read, so setting DISCONNECTED elsewhere ends
                // this thread within one read timeout.
                if (this.hidReceiver.getReceiverState() == global::com.garbeno.responsecardsdk.@internal.ReceiverState.DISCONNECTED)
                {
                    break;
                }
                try
                {
                    int length = this.hidReceiver.readHidMessage(buffer, READ_TIMEOUT);
                    if (length > 0)
                    {
                        stream.write(buffer, 0, length);
                        byte[] message = stream.toByteArray();
                        // The first byte gives the payload length, so the message keeps that many
                        // bytes plus the length byte itself; for example, a first byte of 5 keeps
                        // bytes 0 to 5, six bytes in all.
                        message = org.apache.commons.lang.ArrayUtils.subarray(message, 0, (sbyte)message[0] + 1);
                        // The regex splits the uppercase hex string every two characters, so
                        // "0A1B" is logged as [0A, 1B].
                        LOGGER.debug("IN --> " + java.util.Arrays.toString(java.lang.String.instancehelper_split(java.lang.String.instancehelper_toUpperCase(org.apache.commons.codec.binary.Hex.encodeHexString(message)), "(?<=\\G..)")));
                        this.rawQueue.offer(message);
                        // Resetting clears the stream so the next report does not include bytes
                        // from this one.
                        stream.reset();
                    }
                }
                catch (java.io.IOException)
                {
                    this.hidReceiver.setReceiverState(global::com.garbeno.responsecardsdk.@internal.ReceiverState.DISCONNECTED);
                    break;
                }
                catch (System.Exception ex)
                {
                    // Exceptions that map to a Java exception are logged and the loop keeps
                    // reading; any other exception is rethrown and ends the thread without
                    // reaching the latch decrement.
                    java.lang.Exception exception = IKVM.Runtime.ByteCodeHelper.MapException<java.lang.Exception>(ex, IKVM.Runtime.ByteCodeHelper.MapFlags.None);
                    if (exception == null)
                    {
                        throw;
                    }
                    LOGGER.error(java.lang.Throwable.instancehelper_getMessage(exception), exception);
                }
            }
            // Reached on both break paths, so the latch is counted down whether the receiver was
            // already disconnected or the read failed.
            this.hidReceiver.decrementReadWriteLatch();
            LOGGER.debug("Read Raw Messages Thread Terminated!");
        }

        static ReadRawMessages()
        {
            LOGGER = org.slf4j.LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<global::com.garbeno.responsecardsdk.@internal.ReadRawMessages>.Value);
        }
    }
}
