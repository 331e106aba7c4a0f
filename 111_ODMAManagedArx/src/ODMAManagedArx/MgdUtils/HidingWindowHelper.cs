/*
 * Wraps Win32 window handles for two jobs. WindowHider makes a window transparent from
 * construction until Dispose() makes it visible again, so it is meant for a using block.
 * WndProcHook subclasses a window by replacing its window procedure with a managed delegate that,
 * unless overridden, passes every message to the saved original procedure. Attach saves the
 * original procedure, and IsAttached depends only on whether it is saved. Detach must restore it
 * before the same instance can hook another window.
 */
using System;
using ProjectWise.Integrations.Common.Utils;
using System.Runtime.InteropServices;

namespace ODMAManagedArx.MgdUtils
{
    public class WindowHider : IDisposable
    {
        private IntPtr _hWnd;

        public WindowHider(IntPtr hWnd)
        {
            _hWnd = hWnd;
            // Hiding starts as soon as the object is constructed; the caller owns the handle's
            // lifetime.
            Win32.MakeTransparent(_hWnd);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Only Dispose() passes true, so a Dispose(false) call leaves the window transparent.
            if (disposing)
            {
                // Calling Win32.MakeVisible() on a windows which is about to get closed can lead to a variety of exceptions
                // Only call it when disposing was 'scheduled' on a regular basis
                Win32.MakeVisible(_hWnd);
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }

    public class WndProcHook
    {
        /// <summary>
        /// Held in a field so the delegate is not garbage-collected while native code still calls
        /// through its function pointer.
        /// </summary>
        Win32.WndProcDelegate _newWndProc = null;
        IntPtr _origWndProc = IntPtr.Zero;
        protected readonly IntPtr TimerId = new IntPtr(64751);       // Random number, without significance

        public WndProcHook()
        {
            HookedWnd = IntPtr.Zero;
        }

        /// <summary>
        /// Returns false when already attached, so a second Attach cannot overwrite the saved
        /// original procedure.
        /// </summary>
        internal bool Attach(IntPtr hWnd)
        {
            if (IsAttached)
            {
                return false;
            }

            _newWndProc = new Win32.WndProcDelegate(NewWndProc);
            // Index -4 is GWLP_WNDPROC, the window procedure slot; the old value is saved for
            // forwarding and for Detach.
            _origWndProc = Win32.GetWindowLongPtr(hWnd, -4);
            Win32.SetWindowLongPtr(hWnd, -4, Marshal.GetFunctionPointerForDelegate(_newWndProc));
            this.HookedWnd = hWnd;
            return true;
        }

        /// <summary>
        /// Writes the saved procedure back to the handle passed in, not to HookedWnd, then clears
        /// all hook state.
        /// </summary>
        public void Detach(IntPtr hWnd)
        {
            if (_origWndProc != IntPtr.Zero)
            {
                Win32.SetWindowLongPtr(hWnd, -4, _origWndProc);
                _origWndProc = IntPtr.Zero;
                _newWndProc = null;
                this.HookedWnd = IntPtr.Zero;
            }
        }

        public void Detach()
        {
            if (_origWndProc != IntPtr.Zero)
            {
                Win32.SetWindowLongPtr(this.HookedWnd, -4, _origWndProc);
                _origWndProc = IntPtr.Zero;
                _newWndProc = null;
                this.HookedWnd = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Subclasses override this to intercept messages, and they should call the base method to
        /// keep the window's normal handling.
        /// </summary>
        public virtual IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            return Win32.NativeMethods.CallWindowProc(_origWndProc, hWnd, msg, wParam, lParam);
        }

        public bool IsAttached
        {
            get
            {
                return (_origWndProc != IntPtr.Zero);
            }
        }
        public IntPtr HookedWnd
        {
            get;
            set;
        }
    }
}
