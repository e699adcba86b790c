/*
 * Carries one Response to the static presentation listener, with the response set through
 * setResponse before send is called. The event produces no outgoing message.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class ResponseReceivedEvent : global::com.garbeno.responsecardsdk.@internal.PresentationEvent
    {
        private global::com.garbeno.responsecardsdk.Response response;

        internal ResponseReceivedEvent()
          : base()
        {
        }

        public void setResponse(global::com.garbeno.responsecardsdk.Response response)
        {
            this.response = response;
        }

        public override void send()
        {
            // If setResponse was never called, the listener receives null.
            global::com.garbeno.responsecardsdk.@internal.HidReceiver.getPresentationListener().responseReceivedEvent(this.response);
        }

        public global::com.garbeno.responsecardsdk.Response getResponse()
        {
            return this.response;
        }

        /// <summary>
        /// Null means there are no bytes to write back to the device for this event.
        /// </summary>
        public override byte[] getWriteMessage()
        {
            return null;
        }
    }
}
