// Stand-in for the outside LLeap library, whose managed LLeap object Module1's LLeapInterface
// wraps. Nothing in this program creates one or reaches the wrappers, and there is no LLeap peer
// here: it never connects and has no session or parameters to give.
internal unsafe class LLeap
{
    public bool connect(sbyte* ipAddress) => false;

    public void disconnect() { }

    public bool isConnected() => false;

    public bool getSessionDescription(sbyte* desc) => false;

    public bool getParameter_int(sbyte* name, int* param, bool isModel) => false;

    public bool getParameter_double(sbyte* name, double* param, bool isModel) => false;
}
