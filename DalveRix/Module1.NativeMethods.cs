/*
 * Declares Module1's link to native code: process-wide startup and shutdown fields pinned at fixed
 * addresses, two kernel32 imports for thread priority, and entry points exported by the DalveRix
 * module for string, map, XML and module-lifetime work. Imports that act on an object use
 * ThisCall, so their first pointer argument is passed as the native this pointer. Imports for free
 * functions use Cdecl. Every pointer here is raw unmanaged memory that the caller must keep valid
 * for the length of the call.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Native;
using tinyxml2;

internal partial class Module1
{
    /// <summary>
    /// FixedAddressValueType keeps each of these static fields at one address for the life of the
    /// domain, so native code holding a pointer to one keeps seeing the same storage; each bool
    /// starts false until something assigns it.
    /// </summary>
    [FixedAddressValueType]
    internal static bool initialized_retriable;

    /// <summary>
    /// A plain int counter that starts at 0; nothing here guards it against concurrent updates.
    /// </summary>
    [FixedAddressValueType]
    internal static int initialized_opcounter;

    [FixedAddressValueType]
    internal static bool initializedPerProcess;

    [FixedAddressValueType]
    internal static bool entered;

    [FixedAddressValueType]
    internal static bool initializedNative;

    [FixedAddressValueType]
    internal static bool initializedNativeFromCCTOR;

    /// <summary>
    /// Starts at 0, like the other fixed-address integers.
    /// </summary>
    [FixedAddressValueType]
    internal static int domainCount;

    [FixedAddressValueType]
    internal static uint __exit_list_size;

    /// <summary>
    /// Typed as a pointer to parameterless unmanaged function pointers; it is null until assigned,
    /// and calling through it needs unsafe code.
    /// </summary>
    [FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitbegin_m;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitend_m;

    /// <summary>
    /// Holds a raw uint code that starts at 0; nothing in this file gives it named values.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __native_dllmain_reason;

    [FixedAddressValueType]
    internal static uint __native_vcclrit_reason;

    /// <summary>
    /// The enum declares no named members, so the field holds 0 until a numeric value is assigned.
    /// </summary>
    [FixedAddressValueType]
    internal static __enative_startup_state __native_startup_state;

    /// <summary>
    /// Returns the Win32 BOOL as an int, nonzero on success and zero on failure;
    /// SuppressUnmanagedCodeSecurity skips the unmanaged-code permission stack walk on each call.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("kernel32.dll", EntryPoint = "SetThreadPriority")]
    public static extern int SetThreadPriority(IntPtr hThread, int nPriority);

    /// <summary>
    /// Returns a pseudo-handle that always means the calling thread and needs no closing, so
    /// SetThreadPriority(GetCurrentThread(), n) changes only the thread that makes the call.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("kernel32.dll", EntryPoint = "GetCurrentThread")]
    public static extern IntPtr GetCurrentThread();

    /// <summary>
    /// With ThisCall, p0 travels as the native this pointer; SetLastError makes the marshaller save
    /// the Win32 error so Marshal.GetLastWin32Error can read it afterwards.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DestroyTree(MapTree* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DestroyPair(StringPair* p0);

    /// <summary>
    /// Takes the characters as a pointer plus an explicit uint count and returns a StdString
    /// pointer.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe StdString* AssignChars(StdString* p0, sbyte* p1, uint p2);

    /// <summary>
    /// Takes two uint arguments before the character pointer and a final uint count, and returns a
    /// signed int.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int CompareChars(StdString* p0, uint p1, uint p2, sbyte* p3, uint p4);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void IncrementIterator(MapIteratorBase* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DecrementIterator(MapIteratorBase* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ConstructPair(StringPair* p0, StdString* p1, StdString* p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetStr(StrPair* p0);

    /// <summary>
    /// Uses Cdecl because there is no object argument; the results are written through p1 and p2,
    /// so both must point at caller-owned memory, and the buffer must hold up to four UTF-8 bytes
    /// per code point (for example, U+00E9 needs two).
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ConvertUTF32ToUTF8(uint p0, sbyte* p1, int* p2);

    /// <summary>
    /// Takes its length as an int, whereas AssignChars takes a uint.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void SetStr(StrPair* p0, sbyte* p1, int p2);

    /// <summary>
    /// Takes a node, a character position and a StrPair pointer, and returns a character pointer.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* ParseDeep(XMLNode* p0, sbyte* p1, StrPair* p2);

    /// <summary>
    /// The attribute name travels as a native char pointer, not a managed string, so the caller
    /// supplies pinned or unmanaged bytes.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLAttribute* FindOrCreateAttribute(XMLElement* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* ParseAttributes(XMLElement* p0, sbyte* p1);

    /// <summary>
    /// Each of the following factory calls takes the XMLDocument as the this pointer and returns a
    /// raw pointer typed as the new node kind.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLElement* NewElement(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLComment* NewComment(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLText* NewText(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLDeclaration* NewDeclaration(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLUnknown* NewUnknown(XMLDocument* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLElement* xm(XMLNode* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe XMLElement* xn(XMLNode* p0, sbyte* p1);

    /// <summary>
    /// MarshalAs U1 reads a one-byte C++ bool; the default bool marshalling would read a four-byte
    /// BOOL and pick up whatever is in the upper bytes.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern bool HasPerProcess();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern bool HasNative();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DoInitializeDefaultDomain();

    /// <summary>
    /// p0 points at an opaque LanguageSupport, so its storage must stay valid until the call
    /// returns.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DoInitialize(LanguageSupport* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void UninitializeDefaultDomain();

    /// <summary>
    /// The lock object is passed as a managed object reference into native code.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void SetLockObject(object p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern object GetLockObject();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DestroyLockObject();

    /// <summary>
    /// Both callbacks use Cdecl, take no arguments and return nothing.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _app_exit_callback();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _exit_callback();
}
