using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using b;
using tinyxml2;

internal partial class Module1
{
    [FixedAddressValueType]
    internal static bool initialized_retriable;

    [FixedAddressValueType]
    internal static int initialized_opcounter;

    [FixedAddressValueType]
    internal static bool lp;

    [FixedAddressValueType]
    internal static bool lq;

    [FixedAddressValueType]
    internal static bool lr;

    [FixedAddressValueType]
    internal static bool lv;

    [FixedAddressValueType]
    internal static int ls;

    [FixedAddressValueType]
    internal static uint lz;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* ma;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* mb;

    [FixedAddressValueType]
    internal static uint __native_dllmain_reason;

    [FixedAddressValueType]
    internal static uint __native_vcclrit_reason;

    [FixedAddressValueType]
    internal static __enative_startup_state __native_startup_state;

    [SuppressUnmanagedCodeSecurity]
    [DllImport("kernel32.dll", EntryPoint = "SetThreadPriority")]
    public static extern int SetThreadPriority(IntPtr hThread, int nPriority);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("kernel32.dll", EntryPoint = "GetCurrentThread")]
    public static extern IntPtr GetCurrentThread();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void nh(ax* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void nq(bb* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe an* nr(an* p0, sbyte* p1, uint p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ns(an* p0, uint p1, uint p2, sbyte* p3, uint p4);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ow(bj* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void pm(bj* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void pq(bb* p0, an* p1, an* p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* qw(StrPair* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void qx(uint p0, sbyte* p1, int* p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void qs(StrPair* p0, sbyte* p1, int p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* rh(XMLNode* p0, sbyte* p1, StrPair* p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLAttribute* sp(XMLElement* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* sq(XMLElement* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLElement* sy(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLComment* sz(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLText* ta(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLDeclaration* tb(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLUnknown* tc(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLElement* xm(XMLNode* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLElement* xn(XMLNode* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern bool vb();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern bool vc();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void vf();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void vt(LanguageSupport* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void vw();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void wj(object p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern object wk();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void wl();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _app_exit_callback();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _exit_callback();
}
