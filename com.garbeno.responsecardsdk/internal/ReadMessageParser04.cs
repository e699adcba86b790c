/*
 * Adds no behavior of its own to ReadMessageParser03: the constructor passes the HID receiver and
 * read-message queue straight to the base class, and the static initializer creates the class
 * logger.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class ReadMessageParser04 : global::com.garbeno.responsecardsdk.@internal.ReadMessageParser03
    {
        private static org.slf4j.Logger LOGGER;

        internal ReadMessageParser04(global::com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver, java.util.concurrent.BlockingQueue readMessageQueue)
          : base(hidReceiver, readMessageQueue)
        {
        }

        static ReadMessageParser04()
        {
            // The logger is requested for the ReadMessageParser02 class literal, so log lines from
            // this class appear under that logger's name.
            LOGGER = org.slf4j.LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<global::com.garbeno.responsecardsdk.@internal.ReadMessageParser02>.Value);
        }
    }
}
