/*
 * Java-style enum of the HID receiver's lifecycle states, built as a class with one static
 * instance per state. The static initializer creates the five instances with ordinals 0 to 4 in
 * declaration order and stores them in a private array. values() hands out copies of that array,
 * and valueOf looks a state up by its exact name. DISCONNECTED is the state the raw reader sets
 * after an I/O failure and checks before each read.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    [global::System.Serializable]
    internal sealed class ReceiverState : java.lang.Enum
    {
        /// <summary>
        /// Set by the raw message reader when a read throws IOException; that reader's loop stops
        /// as soon as it sees this state.
        /// </summary>
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState DISCONNECTED;
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState STARTED;
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState STOPPED;
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState SHUTDOWN_READ_MESSAGE_PARSER_THREADS;
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState SHUTDOWN_RESPONSE_QUEUE_THREAD;
        /// <summary>
        /// Holds every state in ordinal order and backs values().
        /// </summary>
        private static ReceiverState[] VALUES;

        /// <summary>
        /// A clone is returned so that callers cannot reorder or overwrite the shared array.
        /// </summary>
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState[] values()
        {
            return (global::com.garbeno.responsecardsdk.@internal.ReceiverState[])global::com.garbeno.responsecardsdk.@internal.ReceiverState.VALUES.Clone();
        }

        /// <summary>
        /// Private, so the five static instances are the only states that can exist.
        /// </summary>
        private ReceiverState(string name, int ordinal)
          : base(name, ordinal)
        {
        }

        /// <summary>
        /// The name must match a declared state exactly, including case, such as "STOPPED";
        /// java.lang.Enum.valueOf throws IllegalArgumentException for an unknown name.
        /// </summary>
        public static global::com.garbeno.responsecardsdk.@internal.ReceiverState valueOf(string name)
        {
            return (global::com.garbeno.responsecardsdk.@internal.ReceiverState)java.lang.Enum.valueOf(ikvm.@internal.ClassLiteral<global::com.garbeno.responsecardsdk.@internal.ReceiverState>.Value, name);
        }

        /// <summary>
        /// Creation order sets the ordinals, so DISCONNECTED is 0 and
        /// SHUTDOWN_RESPONSE_QUEUE_THREAD is 4; the VALUES array follows the same order.
        /// </summary>
        static ReceiverState()
        {
            global::com.garbeno.responsecardsdk.@internal.ReceiverState.DISCONNECTED = new global::com.garbeno.responsecardsdk.@internal.ReceiverState("DISCONNECTED", 0);
            global::com.garbeno.responsecardsdk.@internal.ReceiverState.STARTED = new global::com.garbeno.responsecardsdk.@internal.ReceiverState("STARTED", 1);
            global::com.garbeno.responsecardsdk.@internal.ReceiverState.STOPPED = new global::com.garbeno.responsecardsdk.@internal.ReceiverState("STOPPED", 2);
            global::com.garbeno.responsecardsdk.@internal.ReceiverState.SHUTDOWN_READ_MESSAGE_PARSER_THREADS = new global::com.garbeno.responsecardsdk.@internal.ReceiverState("SHUTDOWN_READ_MESSAGE_PARSER_THREADS", 3);
            global::com.garbeno.responsecardsdk.@internal.ReceiverState.SHUTDOWN_RESPONSE_QUEUE_THREAD = new global::com.garbeno.responsecardsdk.@internal.ReceiverState("SHUTDOWN_RESPONSE_QUEUE_THREAD", 4);
            global::com.garbeno.responsecardsdk.@internal.ReceiverState.VALUES = new global::com.garbeno.responsecardsdk.@internal.ReceiverState[] { global::com.garbeno.responsecardsdk.@internal.ReceiverState.DISCONNECTED, global::com.garbeno.responsecardsdk.@internal.ReceiverState.STARTED, global::com.garbeno.responsecardsdk.@internal.ReceiverState.STOPPED, global::com.garbeno.responsecardsdk.@internal.ReceiverState.SHUTDOWN_READ_MESSAGE_PARSER_THREADS, global::com.garbeno.responsecardsdk.@internal.ReceiverState.SHUTDOWN_RESPONSE_QUEUE_THREAD };
        }
    }
}
