using System;
using System.Runtime.InteropServices;
using System.Text;

namespace CivilDataShortcut
{
    /// <summary>
    /// Native window helpers used by the dialog hooks of the Civil Data Shortcuts module.
    /// </summary>
    internal static partial class Module1
    {
        /// <summary>
        /// Window message that carries a command.
        /// </summary>
        private const uint WM_COMMAND = 0x0111;

        /// <summary>
        /// Command identifier of the Cancel button.
        /// </summary>
        private const int IDCANCEL = 2;

        [DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool PostMessageW(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern int GetWindowTextLengthW(IntPtr hWnd);

        [DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern int GetWindowTextW(IntPtr hWnd, StringBuilder text, int maxCount);

        /// <summary>
        /// Cancels the task dialog.
        /// </summary>
        /// <param name="hWnd">The task dialog window.</param>
        internal static void CancelTaskDialog(IntPtr hWnd)
        {
            PostMessageW(hWnd, WM_COMMAND, new IntPtr(IDCANCEL), IntPtr.Zero);
        }

        /// <summary>
        /// Passes the window to the WPF window listener.
        /// </summary>
        /// <param name="hWnd">The window pointer.</param>
        internal static void ProcessWpfWindow(IntPtr hWnd)
        {
            Presentation.WpfWindowHookListener.ProcessWindow(hWnd);
        }

        /// <summary>
        /// Cancels the task dialog when its title requires it.
        /// </summary>
        /// <param name="hWnd">The task dialog window.</param>
        internal static void CancelTaskDialogSelectively(IntPtr hWnd)
        {
            int length = GetWindowTextLengthW(hWnd) + 1;
            StringBuilder title = new StringBuilder(length);
            GetWindowTextW(hWnd, title, length);
            if (Presentation.TaskDialogChecker.NeedCancelTaskDialog(title.ToString()))
            {
                PostMessageW(hWnd, WM_COMMAND, new IntPtr(IDCANCEL), IntPtr.Zero);
            }
        }
    }
}
