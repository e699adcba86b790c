using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using Native;
using std;
using tinyxml2;

internal partial class Module1
{
    /// <summary>
    /// Fixed addresses let native code keep pointers to these statics, because the runtime does not
    /// move them.
    /// </summary>
    [FixedAddressValueType]
    internal static int uninitialized;

    [FixedAddressValueType]
    internal static Progress.State stateA;

    [FixedAddressValueType]
    internal static bool domainFlag;

    [FixedAddressValueType]
    internal static Progress.State stateB;

    [FixedAddressValueType]
    internal static int initialized;

    [FixedAddressValueType]
    internal static Progress.State stateC;

    [FixedAddressValueType]
    internal static Progress.State stateD;

    [FixedAddressValueType]
    internal unsafe static uint __exit_list_size_app_domain;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitbegin_app_domain;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitend_app_domain;

    [FixedAddressValueType]
    internal unsafe static void* handleValue;

    [FixedAddressValueType]
    internal static int lockCount;

    /// <summary>
    /// Values from EncodePointer must be passed back through DecodePointer before they are used as
    /// pointers.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    [DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
    public static extern unsafe void* DecodePointer(void* Ptr);

    [SuppressUnmanagedCodeSecurity]
    [SecurityCritical]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DllImport("MSVCR100.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_encoded_null")]
    public static extern unsafe void* _encoded_null();

    [SuppressUnmanagedCodeSecurity]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    [DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
    public static extern unsafe void* EncodePointer(void* Ptr);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* @new(uint p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxQueryExceptionSize();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxDetectRethrow(void* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int CloseHandle(void* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* CreateToolhelp32Snapshot(uint p0, uint p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* inet_ntoa(in_addr p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int islower(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int Process32Next(void* p0, tagPROCESSENTRY32* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int isupper(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HINSTANCE__* LoadLibraryA(sbyte* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void delete(void* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ushort ntohs(ushort p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DeleteArray(void* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* strtok(sbyte* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int WideCharToMultiByte(uint p0, uint p1, char* p2, int p3, sbyte* p4, int p5, sbyte* p6, int* p7);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* FindSubstring(sbyte* p0, sbyte* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* malloc(uint p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int Process32First(void* p0, tagPROCESSENTRY32* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void free(void* p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* wu(uint p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* memmove(void* p0, void* p1, uint p2);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void wv(sbyte* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ww(sbyte* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe exception* ConstructException(exception* p0, exception* p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe exception* ConstructException(exception* p0, sbyte** p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DestroyException(exception* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int isdigit(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int isalpha(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* strchr(sbyte* p0, int p1);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int isspace(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int strncmp(sbyte* p0, sbyte* p1, uint p2);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* _getFiberPtrId();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _amsg_exit(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void __security_init_cookie();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void Sleep(uint p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _cexit();

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    [MethodImpl(MethodImplOptions.Unmanaged)]
    [DllImport("DalveRix", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void terminate();

    internal unsafe static sbyte* strstr(sbyte* _Str, sbyte* _SubStr) => FindSubstring(_Str, _SubStr);

    /// <summary>
    /// Only the words at +4 and +8 are copied. The word at +4 is a GCHandle value, so both
    /// interfaces then name the same handle, and only one of them may free it.
    /// </summary>
    internal unsafe static LLeapInterface* AssignInterface(LLeapInterface* p, LLeapInterface* q)
    {
        *(int*)((nint)p + 4L) = *(int*)((nint)q + 4L);
        *(int*)((nint)p + 8L) = *(int*)((nint)q + 8L);
        return p;
    }

    internal unsafe static XMLElement* ElementLookup(XMLNode* p, sbyte* value) => xm(p, value);

    internal unsafe static XMLElement* ElementLookupAlt(XMLNode* p, sbyte* value) => xn(p, value);

    internal unsafe static void delete(void* p, void* q)
    {
    }

    /// <summary>
    /// Bytes are compared as unsigned, so 0x80 sorts after 0x7F even though both are sbyte. A zero
    /// count compares equal and returns 0.
    /// </summary>
    internal unsafe static int CompareBytes(sbyte* _First1, sbyte* _First2, uint _Count)
    {
        int num = 0;
        while (_Count > 0)
        {
            byte b = (byte)(*_First1);
            byte b2 = (byte)(*_First2);
            if (b < b2)
            {
                num = -1;
                break;
            }
            if (b > b2)
            {
                num = 1;
                break;
            }
            _Count--;
            _First1++;
            _First2++;
        }
        return num;
    }

    internal unsafe static void ReleaseContainer(StringMap* p) => DestroyTree((MapTree*)p);

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool Connect(LLeapInterface* p, sbyte* ipAddressP)
    {
        // A zero at +4 means no LLeap object is attached. Each wrapper below then returns false or
        // does nothing instead of resolving the handle.
        uint num = (uint)(*(int*)((nint)p + 4L));
        if (num != 0)
        {
            return GetLLeap((LLeapHandle*)((nint)p + 4L)).connect(ipAddressP);
        }
        return false;
    }

    internal unsafe static void Disconnect(LLeapInterface* p)
    {
        uint num = (uint)(*(int*)((nint)p + 4L));
        if (num != 0)
        {
            GetLLeap((LLeapHandle*)((nint)p + 4L)).disconnect();
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IsConnected(LLeapInterface* p)
    {
        uint num = (uint)(*(int*)((nint)p + 4L));
        if (num != 0)
        {
            return GetLLeap((LLeapHandle*)((nint)p + 4L)).isConnected();
        }
        return false;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool GetSessionDescription(LLeapInterface* p, sbyte* desc)
    {
        // The true result only says a handle was present. The outcome of getSessionDescription
        // itself is not reported.
        uint num = (uint)(*(int*)((nint)p + 4L));
        if (num != 0)
        {
            GetLLeap((LLeapHandle*)((nint)p + 4L)).getSessionDescription(desc);
            return true;
        }
        return false;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool GetParameterInt(LLeapInterface* p, sbyte* name, int* param, [MarshalAs(UnmanagedType.U1)] bool isModel)
    {
        uint num = (uint)(*(int*)((nint)p + 4L));
        if (num != 0)
        {
            return GetLLeap((LLeapHandle*)((nint)p + 4L)).getParameter_int(name, param, isModel);
        }
        return false;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool GetParameterDouble(LLeapInterface* p, sbyte* name, double* param, [MarshalAs(UnmanagedType.U1)] bool isModel)
    {
        uint num = (uint)(*(int*)((nint)p + 4L));
        if (num != 0)
        {
            return GetLLeap((LLeapHandle*)((nint)p + 4L)).getParameter_double(name, param, isModel);
        }
        return false;
    }

    /// <summary>
    /// Layout shared by the string helpers here: 16 bytes of inline storage or a heap pointer at
    /// offset 0, the size at +16 and the capacity at +20. A capacity of 15 marks the empty inline
    /// state.
    /// </summary>
    internal unsafe static StdString* ConstructString(StdString* p, sbyte* _Ptr)
    {
        *(int*)((nint)p + 20L) = 15;
        *(int*)((nint)p + 16L) = 0;
        *(sbyte*)p = 0;
        sbyte* ptr = _Ptr;
        if (*_Ptr != 0)
        {
            do
            {
                ptr++;
            }
            while (*ptr != 0);
        }
        // The length excludes the terminator, so "abc" gives 3.
        long q = ptr - _Ptr;
        AssignChars(p, _Ptr, (uint)q);
        return p;
    }

    /// <summary>
    /// Heap storage exists only when the capacity is 16 or more. Afterwards the string is left
    /// empty and inline, so a second destroy frees nothing.
    /// </summary>
    internal unsafe static void DestroyString(StdString* p)
    {
        if (16u <= (uint)(*(int*)((nint)p + 20L)))
        {
            delete(*(void**)p);
        }
        *(int*)((nint)p + 20L) = 15;
        *(int*)((nint)p + 16L) = 0;
        *(sbyte*)p = 0;
    }

    internal unsafe static StdString* AssignString(StdString* p, sbyte* _Ptr)
    {
        sbyte* ptr = _Ptr;
        if (*_Ptr != 0)
        {
            do
            {
                ptr++;
            }
            while (*ptr != 0);
        }
        long q = ptr - _Ptr;
        return AssignChars(p, _Ptr, (uint)q);
    }

    /// <summary>
    /// The wide form holds 8 UTF-16 units (16 bytes) inline, so its inline capacity is 7 and heap
    /// storage starts at 8.
    /// </summary>
    internal unsafe static void DestroyWideString(StdWideString* p)
    {
        if (8u <= (uint)(*(int*)((nint)p + 20L)))
        {
            delete(*(void**)p);
        }
        *(int*)((nint)p + 20L) = 7;
        *(int*)((nint)p + 16L) = 0;
        *(short*)p = 0;
    }

    internal unsafe static void FreeMarshalBuffer(msclr.interop.details.char_buffer* p) => DeleteArray(*(void**)p);

    /// <summary>
    /// The head node pointer at +4 serves as the end position.
    /// </summary>
    internal unsafe static ay* GetEndIterator(MapTree* p, ay* q)
    {
        *(int*)q = *(int*)((nint)p + 4L);
        return q;
    }

    internal unsafe static MapValue* DereferenceIterator(ay* p) => (MapValue*)(*(int*)p + 12);

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IteratorsDiffer(MapIterator* p, MapIterator* _Right) => *(int*)p != *(int*)_Right;

    /// <summary>
    /// Zeroing after Free leaves the interface in the detached state that the wrappers test for.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void FreeHandle(LLeapHandle* p)
    {
        IntPtr intPtr = new IntPtr(*(int*)p);
        GCHandle gCHandle = (GCHandle)intPtr;
        gCHandle.Free();
        *(int*)p = 0;
    }

    /// <summary>
    /// Callers test the word for zero first, because converting a zero IntPtr to a GCHandle throws
    /// InvalidOperationException.
    /// </summary>
    [SecuritySafeCritical]
    internal unsafe static LLeap GetLLeap(LLeapHandle* p)
    {
        IntPtr intPtr = new IntPtr(*(int*)p);
        GCHandle gCHandle = (GCHandle)intPtr;
        return (LLeap)gCHandle.Target;
    }

    internal unsafe static void DestroyValue(MapValue* p) => DestroyPair((StringPair*)p);

    internal unsafe static StdString* MoveAssignString(StdString* p, StdString* _Right)
    {
        // Self-assignment is skipped because clearing p first would also clear the source.
        if (p != _Right)
        {
            if (16u <= (uint)(*(int*)((nint)p + 20L)))
            {
                delete(*(void**)p);
            }
            *(int*)((nint)p + 20L) = 15;
            *(int*)((nint)p + 16L) = 0;
            *(sbyte*)p = 0;
            // A capacity below 16 means the characters are inline, so they are copied with the
            // terminator, and a size of 5 moves 6 bytes. Otherwise the heap pointer is taken over
            // and cleared in _Right, so the buffer has one owner. _Right is then left empty and
            // inline.
            uint num2 = (uint)(*(int*)((nint)_Right + 20L));
            if (num2 < 16)
            {
                memmove((void*)p, (void*)_Right, (uint)(*(int*)((nint)_Right + 16L) + 1));
            }
            else
            {
                *(int*)p = *(int*)_Right;
                *(int*)_Right = 0;
            }
            *(int*)((nint)p + 16L) = *(int*)((nint)_Right + 16L);
            *(int*)((nint)p + 20L) = *(int*)((nint)_Right + 20L);
            *(int*)((nint)_Right + 20L) = 15;
            *(int*)((nint)_Right + 16L) = 0;
            *(sbyte*)_Right = 0;
        }
        return p;
    }

    internal unsafe static void FreeBuffer(bi* p) => delete(*(void**)((nint)p + 4L));

    internal unsafe static StdString* NodeKey(MapTreeNode._Node* _Pnode) => (StdString*)((nint)_Pnode + 12);

    /// <summary>
    /// The right key's data is picked by the same inline-or-heap rule. A negative CompareChars result over
    /// the left key's full size counts as less-than.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool LessThan(StringLess* p, StdString* _Left, StdString* _Right)
    {
        uint num = (uint)(*(int*)((nint)_Right + 16L));
        sbyte* ptr5;
        if (16u <= (uint)(*(int*)((nint)_Right + 20L)))
        {
            ptr5 = *(sbyte**)_Right;
        }
        else
        {
            ptr5 = (sbyte*)_Right;
        }
        return CompareChars(_Left, 0u, (uint)(*(int*)((nint)_Left + 16L)), ptr5, num) < 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IteratorsEqual(MapIterator* p, MapIterator* _Right) => *(int*)p == *(int*)_Right;

    internal unsafe static MapTreeNode._Node* IteratorNode(MapIteratorBase* p) => *(MapTreeNode._Node**)p;

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IsInsideWideString(StdWideString* p, char* _Ptr)
    {
        if (_Ptr == null)
        {
            return false;
        }
        uint num = (uint)(*(int*)((nint)p + 20L));
        char* ptr4;
        if (8 <= num)
        {
            ptr4 = *(char**)p;
        }
        else
        {
            ptr4 = (char*)p;
        }
        if ((nuint)ptr4 <= (nuint)_Ptr)
        {
            if ((nuint)(ptr4 + *(int*)((nint)p + 16L)) > (nuint)_Ptr)
            {
                return true;
            }
        }
        return false;
    }

    internal unsafe static MapTreeNode._Node** LeftLink(MapTreeNode._Node* _Pnode) => (MapTreeNode._Node**)_Pnode;

    internal unsafe static MapValue* NodeValue(MapTreeNode._Node* _Pnode) => (MapValue*)((nint)_Pnode + 12);

    internal unsafe static void DeallocateNode(MapNodeAllocator* p, MapTreeNode._Node* _Ptr, uint __unnamed001) => delete((void*)_Ptr);

    internal unsafe static MapIterator* MoveNext(MapIterator* p)
    {
        IncrementIterator((MapIteratorBase*)p);
        return p;
    }

    /// <summary>
    /// Checks whether _Ptr points into this string's current characters. The range is half-open, so
    /// the terminator's address gives false, and so does null.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IsInsideString(StdString* p, sbyte* _Ptr)
    {
        if (_Ptr == null)
        {
            return false;
        }
        uint num = (uint)(*(int*)((nint)p + 20L));
        sbyte* ptr3;
        if (16 <= num)
        {
            ptr3 = *(sbyte**)p;
        }
        else
        {
            ptr3 = (sbyte*)p;
        }
        if ((nuint)ptr3 <= (nuint)_Ptr)
        {
            if ((nuint)(ptr3 + *(int*)((nint)p + 16L)) > (nuint)_Ptr)
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// The root is kept in the head node's parent link, so this reads through the head at +4.
    /// </summary>
    internal unsafe static MapTreeNode._Node** RootLink(MapTree* p) => (MapTreeNode._Node**)(*(int*)((nint)p + 4L) + 4);

    /// <summary>
    /// Node layout: left link at 0, parent at +4, right at +8, stored value from +12, colour byte
    /// at +68 and the nil marker at +69.
    /// </summary>
    internal unsafe static sbyte* NodeColor(MapTreeNode._Node* _Pnode) => (sbyte*)((nint)_Pnode + 68);

    internal unsafe static sbyte* NodeIsNil(MapTreeNode._Node* _Pnode) => (sbyte*)((nint)_Pnode + 69);

    internal unsafe static MapTreeNode._Node** ParentLink(MapTreeNode._Node* _Pnode) => (MapTreeNode._Node**)((nint)_Pnode + 4);

    internal unsafe static MapTreeNode._Node** RightLink(MapTreeNode._Node* _Pnode) => (MapTreeNode._Node**)((nint)_Pnode + 8);

    /// <summary>
    /// Frees a subtree without rebalancing. Right children go through recursion and the left chain
    /// through the loop, so stack depth follows the tree height, not the node count.
    /// </summary>
    internal unsafe static void EraseSubtree(MapTree* p, MapTreeNode._Node* _Rootnode)
    {
        MapTreeNode._Node* ptr = _Rootnode;
        // A nonzero byte at +69 marks the nil node, which ends the walk.
        while (*(sbyte*)((nint)ptr + 69) == 0)
        {
            EraseSubtree(p, *(MapTreeNode._Node**)((nint)ptr + 8));
            // The left link is read before the node is freed, and the value is destroyed before
            // its node.
            ptr = *(MapTreeNode._Node**)ptr;
            MapValue* ptr5 = (MapValue*)((nint)_Rootnode + 12);
            DestroyPair((StringPair*)ptr5);
            delete((void*)_Rootnode);
            _Rootnode = ptr;
        }
    }

    internal unsafe static StdString* ValueKey(MapValue* _Val) => (StdString*)_Val;

    internal unsafe static void SwapBytes(sbyte* _Left, sbyte* _Right)
    {
        sbyte result = *_Left;
        *_Left = *_Right;
        *_Right = result;
    }

    internal unsafe static MapValue* PassValue(MapValue* _Val) => _Val;

    internal unsafe static void DestroyAt(MapAllocator* _Alval, MapValue* _Pdest) => DestroyPair((StringPair*)_Pdest);

    internal unsafe static MapIterator* MovePrevious(MapIterator* p)
    {
        DecrementIterator((MapIteratorBase*)p);
        return p;
    }

    /// <summary>
    /// A null destination constructs nothing. If ConstructPair throws, flag stays false and the finally block
    /// runs the two-argument delete that pairs with placement construction.
    /// </summary>
    internal unsafe static void ConstructAt(MapAllocator* _Alval, MapValue* _Pdest, MapValue* _Src)
    {
        MapValue* ptr = _Pdest;
        bool flag = false;
        try
        {
            if (_Pdest == null)
            {
                flag = true;
                return;
            }
            // The second member of the value starts 28 bytes after the key.
            ConstructPair((StringPair*)_Pdest, (StdString*)_Src, (StdString*)((nint)_Src + 28));
            flag = true;
        }
        finally
        {
            if (!flag)
            {
                delete((void*)ptr, (void*)_Pdest);
            }
        }
    }

    /// <summary>
    /// Bytes with the high bit set are never whitespace, so UTF-8 bytes stop the skip and never
    /// reach isspace. The terminating zero also stops it.
    /// </summary>
    internal unsafe static sbyte* SkipWhiteSpace(sbyte* p)
    {
        while ((byte)*p >> 7 == 0 && isspace((byte)*p) != 0)
        {
            p++;
        }
        return p;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsNameStartChar(byte ch)
    {
        // Any byte of 128 or more is accepted, so multibyte UTF-8 names pass byte by byte. 58 is
        // ':' and 95 is '_'.
        if (ch >= 128)
        {
            return true;
        }
        if (isalpha(ch) != 0)
        {
            return true;
        }
        switch (ch)
        {
        default:
            return false;
        case 58:
        case 95:
            break;
        }
        return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsNameChar(byte ch)
    {
        if (ch >= 128 || isalpha(ch) != 0)
        {
            return true;
        }
        if (ch == 58 || ch == 95)
        {
            return true;
        }
        // After the first character, digits, '.' (46) and '-' (45) are allowed too.
        return isdigit(ch) != 0 || ch == 46 || ch == 45;
    }

    /// <summary>
    /// Compares at most nChar characters. The result is true when that many matched or both strings
    /// ended together: ("abc", "abd", 2) is true, and ("ab", "abc", int.MaxValue) is false.
    /// Identical pointers are equal without reading.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool StringEqual(sbyte* p, sbyte* q, int nChar)
    {
        if (p == q)
        {
            return true;
        }
        int num = 0;
        sbyte b = *p;
        while (b != 0)
        {
            sbyte b2 = *q;
            if (b2 == 0 || b != b2 || num >= nChar)
            {
                break;
            }
            p++;
            q++;
            num++;
            b = *p;
        }
        if (num != nChar && (*p != 0 || *q != 0))
        {
            return false;
        }
        return true;
    }

    internal unsafe static XMLElement* NodeToElement(XMLNode* p) => null;

    internal unsafe static XMLText* NodeToText(XMLNode* p) => null;

    internal unsafe static XMLComment* NodeToComment(XMLNode* p) => null;

    internal unsafe static XMLDocument* NodeToDocument(XMLNode* p) => null;

    internal unsafe static XMLDeclaration* NodeToDeclaration(XMLNode* p) => null;

    internal unsafe static XMLUnknown* NodeToUnknown(XMLNode* p) => null;

    internal unsafe static XMLElement* ConstNodeToElement(XMLNode* p) => null;

    internal unsafe static XMLText* ConstNodeToText(XMLNode* p) => null;

    internal unsafe static XMLComment* ConstNodeToComment(XMLNode* p) => null;

    internal unsafe static XMLDocument* ConstNodeToDocument(XMLNode* p) => null;

    internal unsafe static XMLDeclaration* ConstNodeToDeclaration(XMLNode* p) => null;

    internal unsafe static XMLUnknown* ConstNodeToUnknown(XMLNode* p) => null;

    internal unsafe static XMLText* TextToText(XMLText* p) => p;

    internal unsafe static XMLText* ConstTextToText(XMLText* p) => p;

    internal unsafe static XMLComment* CommentToComment(XMLComment* p) => p;

    internal unsafe static XMLComment* ConstCommentToComment(XMLComment* p) => p;

    internal unsafe static XMLDeclaration* DeclarationToDeclaration(XMLDeclaration* p) => p;

    internal unsafe static XMLDeclaration* ConstDeclarationToDeclaration(XMLDeclaration* p) => p;

    internal unsafe static XMLUnknown* UnknownToUnknown(XMLUnknown* p) => p;

    internal unsafe static XMLUnknown* ConstUnknownToUnknown(XMLUnknown* p) => p;

    internal unsafe static XMLElement* ElementToElement(XMLElement* p) => p;

    internal unsafe static XMLElement* ConstElementToElement(XMLElement* p) => p;

    internal unsafe static XMLDocument* DocumentToDocument(XMLDocument* p) => p;

    internal unsafe static XMLDocument* ConstDocumentToDocument(XMLDocument* p) => p;

    internal unsafe static XMLNode* DocumentShallowClone(XMLDocument* p, XMLDocument* q) => null;

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool DocumentShallowEqual(XMLDocument* p, XMLNode* q) => false;

    /// <summary>
    /// Flag 0x200 in the first word means the pair owns the buffer at +4, which is released through
    /// DeleteArray. A pair without that flag is not released here.
    /// </summary>
    internal unsafe static void ResetStrPair(StrPair* p)
    {
        if ((*(int*)p & 0x200) != 0)
        {
            DeleteArray(*(void**)((nint)p + 4L));
        }
        *(int*)p = 0;
        *(int*)((nint)p + 4L) = 0;
        *(int*)((nint)p + 8L) = 0;
    }

    /// <summary>
    /// Moves p into other. Any buffer owned by other is released first, then the three words are
    /// copied and p is cleared, so the buffer keeps a single owner. Moving onto itself does
    /// nothing.
    /// </summary>
    internal unsafe static void TransferStrPair(StrPair* p, StrPair* other)
    {
        if (p != other)
        {
            if ((*(int*)other & 0x200) != 0)
            {
                DeleteArray(*(void**)((nint)other + 4L));
            }
            *(int*)other = 0;
            *(int*)((nint)other + 4L) = 0;
            *(int*)((nint)other + 8L) = 0;
            *(int*)other = *(int*)p;
            *(int*)((nint)other + 4L) = *(int*)((nint)p + 4L);
            *(int*)((nint)other + 8L) = *(int*)((nint)p + 8L);
            *(int*)p = 0;
            *(int*)((nint)p + 4L) = 0;
            *(int*)((nint)p + 8L) = 0;
        }
    }

    /// <summary>
    /// Scans for endTag and records the text before it as [start, match) with strFlags | 0x100. For
    /// "abc--&gt;x" with endTag "--&gt;", the pair spans "abc" and the result points at "x".
    /// Reaching the terminator first returns null. An empty endTag also returns null, since it
    /// never matches a nonzero byte.
    /// </summary>
    internal unsafe static sbyte* ParseUntil(StrPair* p, sbyte* @in, sbyte* endTag, int strFlags)
    {
        sbyte* start = @in;
        sbyte* ptr4 = endTag;
        sbyte b = *endTag;
        if (b != 0)
        {
            do
            {
                ptr4++;
            }
            while (*ptr4 != 0);
        }
        uint len = (uint)(ptr4 - endTag);
        sbyte ch = *@in;
        while (ch != 0)
        {
            // Testing the first byte before strncmp limits the full comparison to positions that
            // can start a match.
            if (ch == b && strncmp(@in, endTag, len) == 0)
            {
                // Any owned buffer is released before the pair is pointed into the input.
                if ((*(int*)p & 0x200) != 0)
                {
                    DeleteArray(*(void**)((nint)p + 4L));
                }
                *(void**)((nint)p + 4L) = (void*)start;
                *(void**)((nint)p + 8L) = (void*)@in;
                *(int*)p = strFlags | 0x100;
                return @in + len;
            }
            @in++;
            ch = *@in;
        }
        return null;
    }

    /// <summary>
    /// Null or empty input and a bad first character give null. Otherwise the pair spans the name
    /// with flags 256, and the result points at the first byte that is not a name character: "item
    /// attr" yields "item" and a pointer at the space.
    /// </summary>
    internal unsafe static sbyte* ParseName(StrPair* p, sbyte* @in)
    {
        if (@in != null)
        {
            int num = *@in;
            if (num != 0)
            {
                if (!IsNameStartChar((byte)num))
                {
                    return null;
                }
                sbyte* ptr = @in;
                @in++;
                int num2 = *@in;
                if (num2 != 0)
                {
                    while (IsNameChar((byte)num2))
                    {
                        @in++;
                        num2 = *@in;
                        if (num2 == 0)
                        {
                            break;
                        }
                    }
                }
                if ((*(int*)p & 0x200) != 0)
                {
                    DeleteArray(*(void**)((nint)p + 4L));
                }
                *(void**)((nint)p + 4L) = (void*)ptr;
                *(void**)((nint)p + 8L) = (void*)@in;
                *(int*)p = 256;
                return @in;
            }
        }
        return null;
    }

    /// <summary>
    /// Rewrites the text in place. Leading whitespace is skipped by moving the start, each inner
    /// run becomes one space, and trailing whitespace is dropped, so "  a \n b  " becomes "a b".
    /// The write pointer never passes the read pointer, which keeps the in-place copy valid.
    /// </summary>
    internal unsafe static void CollapseWhitespace(StrPair* p)
    {
        sbyte* ptr = SkipWhiteSpace(*(sbyte**)((nint)p + 4L));
        *(sbyte**)((nint)p + 4L) = ptr;
        if (*ptr == 0)
        {
            return;
        }
        sbyte* ptr2 = ptr;
        sbyte b = *ptr;
        while (b != 0)
        {
            if ((byte)b >> 7 == 0 && isspace((byte)b) != 0)
            {
                ptr = SkipWhiteSpace(ptr);
                // A run that reaches the terminator is trailing whitespace, so no space is written
                // for it.
                if (*ptr == 0)
                {
                    break;
                }
                *ptr2 = 32;
                ptr2++;
            }
            *ptr2 = *ptr;
            ptr2++;
            ptr++;
            b = *ptr;
        }
        *ptr2 = 0;
    }

    /// <summary>
    /// p must point at the '&amp;' of a reference. Anything other than "&amp;#" returns p + 1 with
    /// *length left at 0, so only the '&amp;' is consumed.
    /// </summary>
    internal unsafe static sbyte* GetCharacterRef(sbyte* p, sbyte* value, int* length)
    {
        *length = 0;
        if (*(sbyte*)((nint)p + 1L) == 35)
        {
            sbyte b = *(sbyte*)((nint)p + 2L);
            if (b != 0)
            {
                uint num = 0u;
                uint num2 = 1u;
                int num3;
                // Only a lowercase 'x' selects hexadecimal. "&#X41;" takes the decimal branch and
                // returns null when it reaches the 'X'.
                if (b == 120)
                {
                    sbyte* ptr = (sbyte*)((nint)p + 3L);
                    if (*ptr == 0)
                    {
                        return null;
                    }
                    // Without a ';' after the digits the reference is rejected with null.
                    ptr = strchr(ptr, 59);
                    if (ptr == null)
                    {
                        return null;
                    }
                    // num3 is the offset of the ';' from p, so the return value lands just past
                    // it. For "&#x1F;" the ';' is at offset 5, and the result is p + 6.
                    num3 = (int)(ptr - p);
                    ptr--;
                    b = *ptr;
                    // Digits are read right to left from just before the ';', with num2 as the
                    // place value 1, 16, 256 and so on. For "&#x1F;" this gives 15 * 1 + 1 * 16 =
                    // 31.
                    while (b != 120)
                    {
                        if (b >= 48 && b <= 57)
                        {
                            num = (uint)(b - 48) * num2 + num;
                        }
                        else if (b >= 97 && b <= 102)
                        {
                            // Subtracting 87 maps 'a'..'f' to 10..15, and subtracting 55 below
                            // does the same for 'A'..'F'.
                            num = (uint)(b - 87) * num2 + num;
                        }
                        else if (b >= 65 && b <= 70)
                        {
                            num = (uint)(b - 55) * num2 + num;
                        }
                        else
                        {
                            return null;
                        }
                        num2 *= 16;
                        ptr--;
                        b = *ptr;
                    }
                }
                else
                {
                    sbyte* ptr2 = (sbyte*)((nint)p + 2L);
                    if (*ptr2 == 0)
                    {
                        return null;
                    }
                    ptr2 = strchr(ptr2, 59);
                    if (ptr2 == null)
                    {
                        return null;
                    }
                    num3 = (int)(ptr2 - p);
                    ptr2--;
                    int num5 = *ptr2;
                    // Decimal digits run back to the '#', so "&#65;" yields 65. Any non-digit in
                    // between returns null.
                    while (num5 != 35)
                    {
                        if (num5 < 48 || num5 > 57)
                        {
                            return null;
                        }
                        num = (uint)(num5 - 48) * num2 + num;
                        num2 *= 10;
                        ptr2--;
                        num5 = *ptr2;
                    }
                }
                ConvertUTF32ToUTF8(num, value, length);
                return (sbyte*)((nint)p + num3 + 1L);
            }
        }
        return (sbyte*)((nint)p + 1L);
    }

    /// <summary>
    /// A null document means the clone is made in the source node's own document, taken from +4.
    /// The other clone helpers follow the same rule.
    /// </summary>
    internal unsafe static XMLNode* CloneText(XMLText* p, XMLDocument* document)
    {
        if (document == null)
        {
            document = *(XMLDocument**)((nint)p + 4L);
        }
        sbyte* ptr = GetStr((StrPair*)((nint)p + 12L));
        XMLText* ptr3 = NewText(document, ptr);
        *(byte*)((nint)ptr3 + 44L) = *(byte*)((nint)p + 44L);
        return (XMLNode*)ptr3;
    }

    internal unsafe static XMLNode* CloneComment(XMLComment* p, XMLDocument* document)
    {
        if (document == null)
        {
            document = *(XMLDocument**)((nint)p + 4L);
        }
        sbyte* ptr = GetStr((StrPair*)((nint)p + 12L));
        return (XMLNode*)NewComment(document, ptr);
    }

    internal unsafe static XMLNode* CloneDeclaration(XMLDeclaration* p, XMLDocument* document)
    {
        if (document == null)
        {
            document = *(XMLDocument**)((nint)p + 4L);
        }
        sbyte* ptr = GetStr((StrPair*)((nint)p + 12L));
        return (XMLNode*)NewDeclaration(document, ptr);
    }

    internal unsafe static XMLNode* CloneUnknown(XMLUnknown* p, XMLDocument* document)
    {
        if (document == null)
        {
            document = *(XMLDocument**)((nint)p + 4L);
        }
        sbyte* ptr = GetStr((StrPair*)((nint)p + 12L));
        return (XMLNode*)NewUnknown(document, ptr);
    }

    /// <summary>
    /// Walks the attributes through the next link at +28 and compares the whole name stored at +4.
    /// Identical pointers match at once.
    /// </summary>
    internal unsafe static XMLAttribute* FindAttribute(XMLElement* p, sbyte* name)
    {
        XMLAttribute* ptr = *(XMLAttribute**)((nint)p + 48L);
        while (ptr != null)
        {
            sbyte* first = name;
            sbyte* ptr3 = GetStr((StrPair*)((nint)ptr + 4L));
            if (ptr3 == name)
            {
                return ptr;
            }
            int num = 0;
            sbyte b = *ptr3;
            while (b != 0)
            {
                sbyte ch = *first;
                if (ch == 0 || b != ch || num >= int.MaxValue)
                {
                    break;
                }
                ptr3++;
                first++;
                num++;
                b = *ptr3;
            }
            if (num == int.MaxValue || (*ptr3 == 0 && *first == 0))
            {
                return ptr;
            }
            ptr = *(XMLAttribute**)((nint)ptr + 28L);
        }
        return null;
    }

    /// <summary>
    /// Gives null when the attribute is missing, or when value is given and differs from the stored
    /// value. With a null value, any present attribute's value is returned.
    /// </summary>
    internal unsafe static sbyte* AttributeValue(XMLElement* p, sbyte* name, sbyte* value)
    {
        XMLAttribute* ptr = FindAttribute(p, name);
        if (ptr == null)
        {
            return null;
        }
        if (value != null && !StringEqual(GetStr((StrPair*)((nint)ptr + 16L)), value, int.MaxValue))
        {
            return null;
        }
        return GetStr((StrPair*)((nint)ptr + 16L));
    }

    /// <summary>
    /// A leading '/' sets the state at +44 to 2. An empty name, where start equals end, rejects the
    /// element with null.
    /// </summary>
    internal unsafe static sbyte* ParseElement(XMLElement* q, sbyte* p, StrPair* endTag)
    {
        p = SkipWhiteSpace(p);
        if (*p == 47)
        {
            *(int*)((nint)q + 44L) = 2;
            p++;
        }
        StrPair* ptr3 = (StrPair*)((nint)q + 12L);
        p = ParseName(ptr3, p);
        if (*(int*)((nint)ptr3 + 4L) == *(int*)((nint)ptr3 + 8L))
        {
            return null;
        }
        p = ParseAttributes(q, p);
        // Content is parsed by ParseDeep only when ParseAttributes left input, that input is not at
        // its end, and the state at +44 is still 0.
        if (p != null && *p != 0 && *(int*)((nint)q + 44L) == 0)
        {
            return ParseDeep((XMLNode*)q, p, endTag);
        }
        return p;
    }

    /// <summary>
    /// Attributes are copied in list order onto the new element under the same names.
    /// </summary>
    internal unsafe static XMLNode* CloneElement(XMLElement* p, XMLDocument* document)
    {
        if (document == null)
        {
            document = *(XMLDocument**)((nint)p + 4L);
        }
        sbyte* first = GetStr((StrPair*)((nint)p + 12L));
        XMLElement* ptr2 = NewElement(document, first);
        XMLAttribute* ptr4 = *(XMLAttribute**)((nint)p + 48L);
        while (ptr4 != null)
        {
            sbyte* ptr5 = GetStr((StrPair*)((nint)ptr4 + 16L));
            sbyte* ptr6 = GetStr((StrPair*)((nint)ptr4 + 4L));
            SetStr((StrPair*)((nint)FindOrCreateAttribute(ptr2, ptr6) + 16L), ptr5, 0);
            ptr4 = *(XMLAttribute**)((nint)ptr4 + 28L);
        }
        return (XMLNode*)ptr2;
    }

    /// <summary>
    /// This is the block size in bytes for this pool. Release overwrites the first 4 bytes of a
    /// block with the list link.
    /// </summary>
    internal unsafe static int ItemSize(MemPoolT52* p) => 52;

    /// <summary>
    /// Pushes mem onto the free list whose head is at +56, storing the old head in the block's
    /// first word, and lowers the count at +60. A null block is ignored. The head is kept as a
    /// 32-bit int, which holds a pointer only in a 32-bit process.
    /// </summary>
    internal unsafe static void Release(MemPoolT52* p, void* mem)
    {
        if (mem != null)
        {
            *(int*)((nint)p + 60L) += -1;
            *(int*)mem = *(int*)((nint)p + 56L);
            *(int*)((nint)p + 56L) = (int)mem;
        }
    }

    internal unsafe static void SetTracked(MemPoolT52* p) => *(int*)((nint)p + 72L) += -1;

    internal unsafe static int ItemSize(MemPoolT36* p) => 36;

    internal unsafe static void Release(MemPoolT36* p, void* mem)
    {
        if (mem != null)
        {
            *(int*)((nint)p + 60L) += -1;
            *(int*)mem = *(int*)((nint)p + 56L);
            *(int*)((nint)p + 56L) = (int)mem;
        }
    }

    internal unsafe static void SetTracked(MemPoolT36* p) => *(int*)((nint)p + 72L) += -1;

    internal unsafe static int ItemSize(MemPoolT48* p) => 48;

    internal unsafe static void Release(MemPoolT48* p, void* mem)
    {
        if (mem != null)
        {
            *(int*)((nint)p + 60L) += -1;
            *(int*)mem = *(int*)((nint)p + 56L);
            *(int*)((nint)p + 56L) = (int)mem;
        }
    }

    internal unsafe static void SetTracked(MemPoolT48* p) => *(int*)((nint)p + 72L) += -1;

    internal unsafe static int ItemSize(MemPoolT44* p) => 44;

    internal unsafe static void Release(MemPoolT44* p, void* mem)
    {
        if (mem != null)
        {
            *(int*)((nint)p + 60L) += -1;
            *(int*)mem = *(int*)((nint)p + 56L);
            *(int*)((nint)p + 56L) = (int)mem;
        }
    }

    internal unsafe static void SetTracked(MemPoolT44* p) => *(int*)((nint)p + 72L) += -1;

    /// <summary>
    /// The first word points either at inline storage starting at +4 or at a separate buffer. Only
    /// the separate buffer is released.
    /// </summary>
    internal unsafe static void FreeDynamicBuffer(bc* p)
    {
        void* ptr3 = *(void**)p;
        if ((nint)ptr3 != (nint)p + 4)
        {
            DeleteArray(ptr3);
        }
    }

    internal unsafe static void FreeDynamicBuffer(bd* p)
    {
        void* ptr3 = *(void**)p;
        if ((nint)ptr3 != (nint)p + 4)
        {
            DeleteArray(ptr3);
        }
    }

    internal unsafe static void FreeDynamicBuffer(be* p)
    {
        void* ptr3 = *(void**)p;
        if ((nint)ptr3 != (nint)p + 4)
        {
            DeleteArray(ptr3);
        }
    }

    internal unsafe static void FreeDynamicBuffer(bf* p)
    {
        void* ptr3 = *(void**)p;
        if ((nint)ptr3 != (nint)p + 4)
        {
            DeleteArray(ptr3);
        }
    }

    /// <summary>
    /// uint.MaxValue marks a reason that was never recorded. Startup is refused only while the
    /// DllMain reason is process attach (1) or detach (0) and no vcclrit reason is set.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsNativeStartupSafe()
    {
        if (__native_dllmain_reason == uint.MaxValue)
        {
            return true;
        }
        if (__native_vcclrit_reason != uint.MaxValue)
        {
            return true;
        }
        return __native_dllmain_reason != 1u && __native_dllmain_reason != 0u;
    }

    internal static void ThrowNestedModuleLoadException(Exception innerException, Exception nestedException)
    {
        throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
    }

    internal static void ThrowModuleLoadException(string errorMessage)
    {
        throw new ModuleLoadException(errorMessage);
    }

    internal static void ThrowModuleLoadException(string errorMessage, Exception innerException)
    {
        throw new ModuleLoadException(errorMessage, innerException);
    }

    internal static void RegisterModuleUninitializer(EventHandler handler)
    {
        ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
    }

    [SecuritySafeCritical]
    internal unsafe static Guid ToGuid(_GUID* guid)
    {
        // Reads the native GUID as 4-, 2- and 2-byte fields followed by 8 single bytes, the order
        // Guid's constructor takes.
        return new Guid((uint)(*(int*)guid), *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
    }

    [SecuritySafeCritical]
    internal unsafe static int EmptyCallback(void* cookie)
    {
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    [SecuritySafeCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool ShouldInitialize()
    {
        return (HasPerProcess() && !initializedPerProcess) || (HasNative() && !initializedNative && (int)__native_startup_state == 0);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool QueryInitFlag()
    {
        return entered;
    }

    internal static void ResetInitialized()
    {
        initialized = 0;
    }

    internal static void ResetUninitialized()
    {
        uninitialized = 0;
    }

    internal static void ResetDomainFlag()
    {
        domainFlag = false;
    }

    internal static void ResetStateC()
    {
        stateC = (Progress.State)0;
    }

    internal static void ResetStateB()
    {
        stateB = (Progress.State)0;
    }

    internal static void ResetStateD()
    {
        stateD = (Progress.State)0;
    }

    internal static void ResetStateA()
    {
        stateA = (Progress.State)0;
    }

    [SecurityCritical]
    internal unsafe static void InitializeDefaultDomain(LanguageSupport* p)
    {
        SetMessage((MessageHandle*)p, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        DoInitializeDefaultDomain();
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void RegisterUnloadEvents(LanguageSupport* p)
    {
        SetMessage((MessageHandle*)p, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(DomainUnload);
    }

    [SecurityCritical]
    internal static void RunAppExitCallbacks()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Clears the startup flags. _cexit and the native state reset run only while
    /// initializedNativeFromCCTOR is set, and initializedNativeFromCCTOR is cleared so they run once.
    /// </summary>
    [SecurityCritical]
    internal unsafe static int ExitCallback(void* cookie)
    {
        _exit_callback();
        initializedPerProcess = false;
        if (initializedNativeFromCCTOR)
        {
            _cexit();
            __native_startup_state = (__enative_startup_state)0;
            initializedNativeFromCCTOR = false;
        }
        initializedNative = false;
        return 0;
    }

    /// <summary>
    /// Runs at most once: it needs initialized set, and the Exchange lets only the first caller
    /// through, even under concurrent unload.
    /// </summary>
    [PrePrepareMethod]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    internal static void DomainUnload(object source, EventArgs arguments)
    {
        if (initialized != 0 && Interlocked.Exchange(ref uninitialized, 1) == 0)
        {
            // domainCount counts successful entries through Initialize. The decrement comes before the exit
            // callbacks so the last one out is known, and only that one runs UninitializeDefaultDomain.
            bool flag = Interlocked.Decrement(ref domainCount) == 0;
            RunAppExitCallbacks();
            if (flag)
            {
                UninitializeDefaultDomain();
            }
        }
    }

    /// <summary>
    /// Undoes a counted startup after a failure. An exception raised here is rethrown wrapped
    /// together with the original, so neither is lost.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void Cleanup(LanguageSupport* p, Exception innerException)
    {
        try
        {
            bool flag = Interlocked.Decrement(ref domainCount) == 0;
            RunAppExitCallbacks();
            if (flag)
            {
                UninitializeDefaultDomain();
            }
        }
        catch (Exception nestedException)
        {
            ThrowNestedModuleLoadException(innerException, nestedException);
        }
        catch
        {
            ThrowNestedModuleLoadException(innerException, null);
        }
    }

    [SecurityCritical]
    internal unsafe static LanguageSupport* ConstructLanguageSupport(LanguageSupport* p)
    {
        AllocateHandle((MessageHandle*)p);
        return p;
    }

    [SecurityCritical]
    internal unsafe static void DestroyLanguageSupport(LanguageSupport* p)
    {
        FreeMessageHandle((MessageHandle*)p);
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void Initialize(LanguageSupport* p)
    {
        // flag tells the handlers whether domainCount was incremented and so whether there is a count to
        // undo.
        bool flag = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            // The message is set before each phase, so a failure reports the last phase started.
            // InitializeDefaultDomain and RegisterUnloadEvents replace it with their own.
            SetMessage((MessageHandle*)p, "The C++ module failed to load.\n");
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                // The increment sits in the finally of a constrained region, so a thread abort
                // cannot separate it from flag = true.
                Interlocked.Increment(ref domainCount);
                flag = true;
            }
            DoInitialize(p);
        }
        catch (Exception innerException)
        {
            if (flag)
            {
                Cleanup(p, innerException);
            }
            // Both handlers always throw ModuleLoadException carrying the message last set.
            ThrowModuleLoadException(GetMessage((MessageHandle*)p), innerException);
        }
        catch
        {
            if (flag)
            {
                Cleanup(p, null);
            }
            ThrowModuleLoadException(GetMessage((MessageHandle*)p), null);
        }
    }

    /// <summary>
    /// A normal GCHandle with no target. SetMessage fills it later, and FreeMessageHandle must
    /// release it. It is read back as a 32-bit int, which holds it only in a 32-bit process.
    /// </summary>
    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal unsafe static MessageHandle* AllocateHandle(MessageHandle* p)
    {
        IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
        *(void**)p = intPtr.ToPointer();
        return p;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void FreeMessageHandle(MessageHandle* p)
    {
        IntPtr intPtr = new IntPtr(*(int*)p);
        GCHandle gCHandle = (GCHandle)intPtr;
        gCHandle.Free();
        *(int*)p = 0;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static MessageHandle* SetMessage(MessageHandle* p, string t)
    {
        IntPtr intPtr = new IntPtr(*(int*)p);
        GCHandle gCHandle = (GCHandle)intPtr;
        gCHandle.Target = t;
        return p;
    }

    [SecuritySafeCritical]
    internal unsafe static string GetMessage(MessageHandle* p)
    {
        IntPtr intPtr = new IntPtr(*(int*)p);
        GCHandle gCHandle = (GCHandle)intPtr;
        return (string)gCHandle.Target;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static ValueType GetHandleValue()
    {
        if (handleValue != null)
        {
            IntPtr intPtr = new IntPtr(handleValue);
            return (ValueType)GCHandle.FromIntPtr(intPtr);
        }
        return null;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void SetHandleValue(object value)
    {
        handleValue = null;
        SetLockObject(value);
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool HasLock()
    {
        return GetLockObject() != null;
    }

    /// <summary>
    /// lockCount counts nested Enter calls. The first call without a lock creates the lock object
    /// and restarts the count.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void AddReference()
    {
        if (!HasLock())
        {
            SetHandleValue(new object());
            lockCount = 0;
        }
        lockCount++;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void RemoveReference()
    {
        // Enter and Leave must be paired so the count returns to zero, which is where DestroyLockObject runs.
        lockCount--;
        if (lockCount == 0)
        {
            DestroyLockObject();
        }
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool Enter()
    {
        AddReference();
        return HasLock();
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void Leave()
    {
        RemoveReference();
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static int _initatexit_m()
    {
        int result = 0;
        // Returns 0 when Enter does not report the lock, leaving the list unset.
        if (Enter())
        {
            // 128 bytes hold 32 four-byte function pointers, which matches __exit_list_size = 32. The head is
            // stored encoded and must pass through DecodePointer before use. Begin equal to end
            // means an empty list.
            IntPtr intPtr = Marshal.AllocHGlobal(128);
            __onexitbegin_m = (delegate*<void>*)EncodePointer(intPtr.ToPointer());
            __onexitend_m = __onexitbegin_m;
            __exit_list_size = 32u;
            result = 1;
        }
        return result;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static int _initatexit_app_domain()
    {
        if (Enter())
        {
            IntPtr intPtr = Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)EncodePointer(intPtr.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32u;
        }
        // Unlike _initatexit_m, this returns 1 even when the list was not set up.
        return 1;
    }

    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        return typeof(ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// The argument holds a metadata token, not an address. It is resolved against this module and
    /// turned into a callable pointer.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static delegate*<void*> ResolveFunctionPointer(delegate*<void*> methodToken)
    {
        RuntimeMethodHandle handle = GetThisModuleHandle().ResolveMethodHandle((int)(void*)methodToken);
        return (delegate*<void*>)handle.GetFunctionPointer().ToPointer();
    }
}
