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
internal struct tagMSG
{
    public IntPtr hwnd;
    public uint message;
    public UIntPtr wParam;
    public IntPtr lParam;
    public uint time;
    public int ptX;
    public int ptY;
}

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Mirroring for the native property page that hosts the CONNECT association UI; only handled through pointers.
    /// </summary>
    [NativeCppClass]
    internal struct AdapterProjectPropertyPage
    {
    }
}
