/*
 * Exposes the Win32 GetWindowRect call from user32.dll through a public wrapper, so code outside
 * this class can read a window's rectangle into RECT.
 */
using System;
using System.Runtime.InteropServices;

namespace Bentley.Deliverables.Login
{
    public static class NativeMethods
    {
        [DllImport("user32.dll", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool GetWindowRect(IntPtr hwnd, out RECT lpRect);

        public static bool CallGetWndRect(IntPtr hwnd, out RECT lpRect)
        {
            return GetWindowRect(hwnd, out lpRect);
        }
    }
}
