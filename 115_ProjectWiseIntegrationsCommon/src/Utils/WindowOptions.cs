using System;
using System.Runtime.InteropServices;

namespace ProjectWise.Integrations.Common.Utils
{
    /// <summary>
    /// State of a (host) window
    /// </summary>
    public static class WindowOptions
    {
        [DllImport("user32.dll")]
        static extern bool IsZoomed(IntPtr hWnd);

        public static bool IsWindowMaximized(IntPtr hWnd)
        {
            return hWnd != IntPtr.Zero && IsZoomed(hWnd);
        }
    }
}
