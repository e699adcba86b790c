/*
 * Records whether one device's final send passed its checksum, and when that was recorded. A later
 * packet from the same device that carries only the final message can then reuse this outcome for
 * a short time.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed partial class SelfPacedFinalSendEvent
    {
        internal sealed class SelfPacedFinalSendResult
        {
            private java.util.Date timestamp;

            private bool valid;

            /// <summary>
            /// This is the time, in milliseconds after the last setValid call, during which a
            /// stored valid outcome still counts.
            /// </summary>
            private const int EXPIRATION_MILLISECONDS = 3000;

            internal SelfPacedFinalSendEvent owner;

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public SelfPacedFinalSendResult(SelfPacedFinalSendEvent owner, bool valid) : base()
            {
                this.owner = owner;
                this.setValid(valid);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public void setValid(bool valid)
            {
                this.valid = valid;
                // The timestamp is taken on every call, so each call to setValid starts the expiry
                // window again.
                this.timestamp = new java.util.Date();
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public SelfPacedFinalSendResult(SelfPacedFinalSendEvent owner) : this(owner, false)
            {
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public bool isValid()
            {
                java.util.Date date = new java.util.Date();
                // Returns true only when the flag is set and less than 3000 ms have passed since
                // it was set. For example, a result recorded at 10 000 ms and checked at 12 999 ms
                // is valid, but checked at 13 000 ms it is not.
                if (this.valid && date.getTime() - this.timestamp.getTime() < EXPIRATION_MILLISECONDS)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
    }
}
