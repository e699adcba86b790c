/*
 * Declares empty structs that serve only as opaque pointee types for the native imports, small
 * exception types for module load failures, and a singleton that attaches a handler to both unload
 * events of the current domain.
 */
using System;
using System.Runtime.InteropServices;

// Native types that Module1 only points at, and the C++ runtime's own managed types that a
// mixed-mode module carries.

namespace Native
{
    /// <summary>
    /// These structs have no fields, so a pointer to one carries no layout; they can be passed
    /// through but never read or sized as native data.
    /// </summary>
    internal struct StdString { }
    internal struct StdWideString { }
    internal struct MapIterator { }
    internal struct StringLess { }
    internal struct StringMap { }
    internal struct LLeapHandle { }
    internal struct MemPoolT52 { }
    internal struct MemPoolT36 { }
    internal struct MemPoolT48 { }
    internal struct MemPoolT44 { }
    internal struct MapTree { }
    internal struct ay { }
    internal struct MapValue { }
    internal struct StringPair { }
    internal struct bc { }
    internal struct bd { }
    internal struct be { }
    internal struct bf { }
    internal struct MapAllocator { }
    internal struct MapTreeNode { internal struct _Node { } }
    internal struct bi { }
    internal struct MapIteratorBase { }
    internal struct MapNodeAllocator { }
    internal struct MessageHandle { }
}

namespace std
{
    internal struct exception { }
}

namespace tinyxml2
{
    internal struct XMLNode { }
    internal struct XMLElement { }
    internal struct XMLText { }
    internal struct XMLComment { }
    internal struct XMLDocument { }
    internal struct XMLDeclaration { }
    internal struct XMLUnknown { }
    internal struct XMLAttribute { }
    internal struct StrPair { }
}

namespace msclr.interop.details
{
    internal struct char_buffer { }
}

internal struct LLeapInterface { }
internal struct LanguageSupport { }
internal struct tagPROCESSENTRY32 { }
internal struct _s__ThrowInfo { }
internal struct HINSTANCE__ { }
internal struct _EXCEPTION_POINTERS { }
internal struct _GUID { }

/// <summary>
/// Size = 4 gives this otherwise empty struct the four-byte size of an IPv4 address, so sizeof and
/// pointer arithmetic step in four-byte units.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct in_addr { }

/// <summary>
/// Declares no members, so any value it holds is a bare number.
/// </summary>
internal enum __enative_startup_state { }

internal static class Progress
{
    internal enum State { }
}

internal class ThisModule { }

internal class ModuleLoadException : Exception
{
    public ModuleLoadException(string message) : base(message) { }

    public ModuleLoadException(string message, Exception innerException) : base(message, innerException) { }
}

/// <summary>
/// Keeps two failures: the inner exception goes to the base class, while the nested one is kept in
/// NestedException.
/// </summary>
internal class ModuleLoadExceptionHandlerException : ModuleLoadException
{
    public ModuleLoadExceptionHandlerException(string message, Exception innerException, Exception nestedException) : base(message, innerException)
    {
        NestedException = nestedException;
    }

    public Exception NestedException { get; }
}

internal sealed class ModuleUninitializer
{
    /// <summary>
    /// Created once when the type initializes and shared by all callers.
    /// </summary>
    internal static readonly ModuleUninitializer _ModuleUninitializer = new ModuleUninitializer();

    /// <summary>
    /// The same handler is attached to both DomainUnload and ProcessExit, so it runs each time
    /// either event is raised; nothing here removes it.
    /// </summary>
    internal void AddHandler(EventHandler handler)
    {
        AppDomain.CurrentDomain.DomainUnload += handler;
        AppDomain.CurrentDomain.ProcessExit += handler;
    }
}
