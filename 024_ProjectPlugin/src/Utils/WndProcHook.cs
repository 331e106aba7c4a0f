/*
 * Replaces a native window's procedure with NewWndProc and keeps the previous one so Detach can
 * restore it. An override of NewWndProc calls the base to pass messages on to that previous
 * procedure. Only one window is hooked at a time: Attach returns false while attached, and Dispose
 * detaches from HookedWnd.
 */
using System;
using System.Runtime.InteropServices;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.Utils
{
    /// <summary>
    /// Subclasses a native window: its messages go to <see cref="NewWndProc"/>, which hands them on to the window's
    /// own procedure unless an override takes them.
    /// </summary>
    public class WndProcHook : IDisposable
    {
        private Win32.WndProcDelegate _newWndProc;
        private IntPtr _origWndProc = IntPtr.Zero;

        protected readonly IntPtr TimerId = new IntPtr(64751);

        public bool Attach(IntPtr hWnd)
        {
            if (IsAttached)
                return false;
            // Held in a field so the delegate behind the native function pointer is not collected
            // while the window still calls it. Detach drops it only after restoring the original
            // procedure.
            _newWndProc = NewWndProc;
            _origWndProc = Win32.GetWindowLongPtr(hWnd, Win32.GWL_WNDPROC);
            Win32.SetWindowLongPtr(hWnd, Win32.GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(_newWndProc));
            HookedWnd = hWnd;
            return true;
        }

        public void Detach(IntPtr hWnd)
        {
            // A zero original procedure means not attached, so Detach then does nothing.
            if (_origWndProc == IntPtr.Zero)
                return;
            Win32.SetWindowLongPtr(hWnd, Win32.GWL_WNDPROC, _origWndProc);
            _origWndProc = IntPtr.Zero;
            _newWndProc = null;
            HookedWnd = IntPtr.Zero;
        }

        public void Detach() => Detach(HookedWnd);

        public virtual IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            return Win32.CallWindowProc(_origWndProc, hWnd, msg, wParam, lParam);
        }

        public bool IsAttached => _origWndProc != IntPtr.Zero;

        public IntPtr HookedWnd { get; set; }

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
                Detach();
        }
    }
}
