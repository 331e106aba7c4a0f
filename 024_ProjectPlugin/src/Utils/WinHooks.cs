/*
 * Installs a CBT hook limited to the constructing thread and passes the handle of each window
 * about to be activated to an IHook handler. The handler also receives this object, so it can end
 * the hook itself. UnHook removes the native hook only once, clears the handle and lets a handler
 * that also implements IUnhookHandler react. Dispose does the same.
 */
using System;
using System.Runtime.InteropServices;

namespace ProjectPlugin.Utils
{
    /// <summary>
    /// Watches the windows that the host's UI thread activates while it is set (a CBT hook) and hands each one to
    /// the hook handler (<see cref="IHook"/>); the handler unhooks once it has done its work.
    /// </summary>
    public class WinHooks : IDisposable
    {
        private const int WH_CBT = 5;
        private const int HCBT_ACTIVATE = 5;

        private delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);

        private static class NativeMethods
        {
            [DllImport("user32.dll", SetLastError = true)]
            public static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, uint dwThreadId);

            [DllImport("user32.dll", SetLastError = true)]
            public static extern bool UnhookWindowsHookEx(IntPtr hhk);

            [DllImport("user32.dll")]
            public static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

            [DllImport("kernel32.dll")]
            public static extern uint GetCurrentThreadId();
        }

        private readonly IHook _hook;
        /// <summary>
        /// The delegate must stay referenced in this field while the hook is set; otherwise the
        /// garbage collector could reclaim it while user32 still calls it.
        /// </summary>
        private readonly HookProc _proc;
        private IntPtr _handle;

        public WinHooks(IHook hook)
        {
            _hook = hook;
            _hook.WinHook = this;
            _proc = CbtProc;
            _handle = NativeMethods.SetWindowsHookEx(WH_CBT, _proc, IntPtr.Zero, NativeMethods.GetCurrentThreadId());
        }

        private IntPtr CbtProc(int code, IntPtr wParam, IntPtr lParam)
        {
            // The handle is copied first because ProcessWindow may call UnHook, which zeroes
            // _handle before CallNextHookEx runs.
            IntPtr handle = _handle;
            if (code == HCBT_ACTIVATE)
                _hook.ProcessWindow(wParam);
            return NativeMethods.CallNextHookEx(handle, code, wParam, lParam);
        }

        public void UnHook()
        {
            if (_handle == IntPtr.Zero) return;
            NativeMethods.UnhookWindowsHookEx(_handle);
            _handle = IntPtr.Zero;
            (_hook as IUnhookHandler)?.OnUnhook();
        }

        public void Dispose()
        {
            UnHook();
        }
    }
}
