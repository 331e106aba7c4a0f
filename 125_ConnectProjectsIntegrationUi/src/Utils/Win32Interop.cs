/*
 * Extension method that shows a WPF window as a modal dialog owned by a native window handle, and
 * returns ShowDialog's result.
 */
using System;
using System.Windows;
using System.Windows.Interop;

namespace ConnectProjectsIntegration.Ui.Utils
{
    internal static class Win32Interop
    {
        public static bool? ShowDialog(this Window window, IntPtr ownerWindowHandle)
        {
            WindowInteropHelper wih = new WindowInteropHelper(window);
            // The owner must be set before ShowDialog so the dialog is modal to, and stays above,
            // the native window.
            wih.Owner = ownerWindowHandle;
            return window.ShowDialog();
        }
    }
}
