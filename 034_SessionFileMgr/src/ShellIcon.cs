/*
 * Gets a file's large icon from the shell as a managed Icon, or null when the shell gives none or
 * its DLL is absent. The native handle is copied and then destroyed, so the caller owns only the
 * returned Icon.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace SessionFileMgr
{
    /// <summary>
    /// The shell's icon of a file.
    /// </summary>
    [ComVisible(false)]
    public static class ShellIcon
    {
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHFILEINFO
        {
            public IntPtr hIcon;
            public int iIcon;
            public uint dwAttributes;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string szDisplayName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
            public string szTypeName;
        }

        private const uint SHGFI_ICON = 0x100;
        /// <summary>
        /// Zero adds no bit, so the large size is what SHGetFileInfo returns when no small-icon
        /// flag is set.
        /// </summary>
        private const uint SHGFI_LARGEICON = 0x0;

        public static Icon GetLargeIcon(string sFilename)
        {
            return GetIcon(sFilename, SHGFI_ICON | SHGFI_LARGEICON);
        }

        private static Icon GetIcon(string sFilename, uint flags)
        {
            SHFILEINFO shinfo = new SHFILEINFO();
            try
            {
                if (NativeMethods.SHGetFileInfo(sFilename, 0, ref shinfo, (uint)Marshal.SizeOf(shinfo), flags) == IntPtr.Zero
                    || shinfo.hIcon == IntPtr.Zero)
                    return null;
            }
            catch (DllNotFoundException)
            {
                // no shell on this system
                return null;
            }

            // Icon.FromHandle does not take ownership of the handle, so it is cloned into a copy
            // before the shell's handle is destroyed; without the clone, the returned Icon would
            // point at a freed handle.
            Icon icon = (Icon)Icon.FromHandle(shinfo.hIcon).Clone();
            NativeMethods.DestroyIcon(shinfo.hIcon);
            return icon;
        }
    }
}
