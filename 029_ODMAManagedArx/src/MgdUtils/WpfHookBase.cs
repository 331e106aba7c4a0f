/*
 * WpfHookBase maps a window handle to its HwndSource and root WPF Window, ignoring handles without
 * either, and passes that window to the subclass's ProcessWfpWindow; WinHook exposes a WinHooks
 * instance that subclasses can unhook.
 */
namespace ODMAManagedArx.MgdUtils
{
    using System;
    using System.Windows;
    using System.Windows.Interop;

    /// <summary>
    /// Helper Wpf base class for easier window hooking/hooking
    /// </summary>
    public abstract class WpfHookBase : IHook
    {
        public WinHooks WinHook
        {
            get;
            set;
        }

        public void ProcessWindow (IntPtr hwnd)
        {
            HwndSource source = HwndSource.FromHwnd (hwnd);
            if (source == null)
                return;
            Window window = source.RootVisual as Window;
            if (window == null)
                return;
            ProcessWfpWindow (window);
        }

        public abstract void ProcessWfpWindow (Window window);
    }
}
