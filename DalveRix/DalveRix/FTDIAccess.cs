namespace DalveRix
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The kernel32 event call that the FTDI receivers of RC_API_dotNet wait on.
    /// </summary>
    public class FTDIAccess
    {
        [DllImport("kernel32.dll", EntryPoint = "CreateEventA")]
        public static extern int CreateEvent(int lpEventAttributes, int bManualReset, int bInitialState, string lpName);
    }
}
