/*
 * Declares the native calls this assembly's managed classes use, plus two helpers built on them.
 * The DMS client's connected-project association calls take GUIDs by pointer. From user32 come the
 * key-state and message-posting calls. One helper copies a native MSG into WPF's MSG, and the
 * other reads which modifier keys are held.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

/// <summary>
/// The native functions and message helpers that the managed classes of this assembly call, moved out of Module1.cs
/// (the decompiled native helper code, out of the build) with their library names restored.
/// </summary>
internal partial class Module1
{
    /// <summary>
    /// Each association call takes the project's GUID as a pointer to _GUID, and set and get also
    /// take the connected project's GUID. The int result is returned as the native side gives it.
    /// </summary>
    [DllImport("dmscli", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_DeleteConnectedProjectAssociationByGUID(_GUID* projectGuid);

    [DllImport("dmscli", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_SetConnectedProjectAssociationByGUID(_GUID* projectGuid, _GUID* connectedProjectGuid);

    [DllImport("dmscli", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_GetConnectedProjectAssociationByGUID(_GUID* projectGuid, _GUID* connectedProjectGuid);

    [DllImport("user32", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern short GetKeyState(int virtualKey);

    [DllImport("user32", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int PostMessageW(HWND__* window, uint message, uint wParam, int lParam);

    /// <summary>
    /// Copies each field by byte offset rather than through tagMSG's fields. hwnd is read
    /// pointer-sized at offset 0. The rest are each read as a four-byte int: message at 4, wParam
    /// at 8, lParam at 12, time at 16, and the point at 20 and 24.
    /// </summary>
    internal static unsafe System.Windows.Interop.MSG ConvertNativeMessage(tagMSG* nativeMessage)
    {
        System.Windows.Interop.MSG result = default(System.Windows.Interop.MSG);
        result.hwnd = new IntPtr(*(void**)nativeMessage);
        result.lParam = new IntPtr(*(int*)((nint)nativeMessage + 12));
        result.message = *(int*)((nint)nativeMessage + 4);
        result.pt_x = *(int*)((nint)nativeMessage + 20);
        result.pt_y = *(int*)((nint)nativeMessage + 24);
        result.time = *(int*)((nint)nativeMessage + 16);
        result.wParam = new IntPtr(*(int*)((nint)nativeMessage + 8));
        return result;
    }

    /// <summary>
    /// Combines the flags of the virtual keys Alt (18), Control (17), Shift (16) and the left and
    /// right Windows keys (91, 92). For example, holding Ctrl and Shift gives Control | Shift.
    /// </summary>
    internal static System.Windows.Input.ModifierKeys GetModifierKeys()
    {
        System.Windows.Input.ModifierKeys modifierKeys = System.Windows.Input.ModifierKeys.None;
        System.Windows.Input.ModifierKeys modifierKeys2;
        // GetKeyState sets the high bit 0x8000 while the key is down. The short is masked after
        // widening to int, and the ushort cast leaves 0x8000 nonzero.
        if (0 == (ushort)(GetKeyState(18) & 0x8000))
        {
            modifierKeys2 = modifierKeys;
        }
        else
        {
            modifierKeys2 = System.Windows.Input.ModifierKeys.Alt;
        }
        modifierKeys = modifierKeys2;
        if (0 != (ushort)(GetKeyState(17) & 0x8000))
        {
            modifierKeys |= System.Windows.Input.ModifierKeys.Control;
        }
        if (0 != (ushort)(GetKeyState(16) & 0x8000))
        {
            modifierKeys |= System.Windows.Input.ModifierKeys.Shift;
        }
        if (0 != (ushort)(GetKeyState(91) & 0x8000) || 0 != (ushort)(GetKeyState(92) & 0x8000))
        {
            modifierKeys |= System.Windows.Input.ModifierKeys.Windows;
        }
        return modifierKeys;
    }
}
