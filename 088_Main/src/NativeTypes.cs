using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

/// <summary>
/// Native window (HWND).
/// </summary>
[NativeCppClass]
internal struct HWND__
{
    public int unused;
}

/// <summary>
/// Native window message (MSG).
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct tagMSG
{
    public HWND__* hwnd;
    public uint message;
    public UIntPtr wParam;
    public IntPtr lParam;
    public uint time;
    public int ptX;
    public int ptY;
}

/// <summary>
/// Native GUID.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal struct _GUID
{
    public uint Data1;
    public ushort Data2;
    public ushort Data3;
    public ulong Data4;
}

namespace Bentley
{
    /// <summary>
    /// The native boolean of the maker's libraries.
    /// </summary>
    internal enum BentleyTrueFalse
    {
        False = 0,
        True = 1,
    }
}

namespace Bentley.NativeLogging
{
    /// <summary>
    /// Severity of the native logger's messages.
    /// </summary>
    internal enum SEVERITY
    {
        LOG_FATAL = 0,
        LOG_ERROR = -1,
        LOG_WARNING = -2,
        LOG_INFO = -3,
        LOG_DEBUG = -4,
        LOG_TRACE = -5,
    }
}

namespace ConnectProjectsIntegration.Main
{
    /// <summary>
    /// Mirroring for the native property page that hosts the CONNECT association UI; only handled through pointers.
    /// </summary>
    [NativeCppClass]
    internal struct AdapterProjectPropertyPage
    {
    }
}
