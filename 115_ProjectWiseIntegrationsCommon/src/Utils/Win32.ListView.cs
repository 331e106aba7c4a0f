using System;
using System.Runtime.InteropServices;
using System.Text;

namespace ProjectWise.Integrations.Common.Utils
{
    /// <summary>
    /// The list-view messages and items, dialog-control ids, keys, window texts into a buffer and plain timers the
    /// Revit plug-in's dialog hooks use (ProjectPlugin: CloudOpenDialogHook, the PDF printer hooks, PrintPropertiesHook,
    /// ManageLinksHook).
    /// </summary>
    public static partial class Win32
    {
        public const int LVM_FIRST = 0x1000;
        public const int LVM_GETITEMCOUNT = LVM_FIRST + 4;
        public const int LVM_SETITEMSTATE = LVM_FIRST + 43;
        public const uint LVIF_TEXT = 0x0001;
        public const uint LVIF_STATE = 0x0008;
        public const uint LVIS_FOCUSED = 0x0001;
        public const uint LVIS_SELECTED = 0x0002;
        public const int VK_RETURN = 0x0D;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct LVITEM
        {
            public uint mask;
            public int iItem;
            public int iSubItem;
            public uint state;
            public uint stateMask;
            public IntPtr pszText;
            public int cchTextMax;
            public int iImage;
            public IntPtr lParam;
        }

        private static class ListViewNativeMethods
        {
            [DllImport("user32.dll")]
            public static extern int GetDlgCtrlID(IntPtr hWnd);

            [DllImport("user32.dll", CharSet = CharSet.Unicode)]
            public static extern int GetWindowText(IntPtr hWnd, StringBuilder text, int maxCount);

            [DllImport("user32.dll", CharSet = CharSet.Unicode)]
            public static extern IntPtr SendMessage(IntPtr hWnd, uint msg, IntPtr wParam, ref TCITEM lParam);
        }

        /// <summary>Tab-control item query (TCM_GETITEMW).</summary>
        public static IntPtr SendMessage(IntPtr hWnd, uint msg, IntPtr wParam, ref TCITEM item) { return ListViewNativeMethods.SendMessage(hWnd, msg, wParam, ref item); }

        public static int GetDlgCtrlID(IntPtr hWnd) { return ListViewNativeMethods.GetDlgCtrlID(hWnd); }

        public static int GetWindowText(IntPtr hWnd, StringBuilder text, int maxCount) { return ListViewNativeMethods.GetWindowText(hWnd, text, maxCount); }

        /// <summary>A timer that posts WM_TIMER to the window.</summary>
        public static IntPtr SetTimer(IntPtr hWnd, IntPtr id, uint elapse) { return SetTimer(hWnd, id, elapse, null); }
    }
}
