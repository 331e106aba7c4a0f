using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace PWOfficeAddInImpl
{
    /// <summary>
    /// Watches the Office thread's keyboard for the shortcuts that the integration takes over: Ctrl+O (open),
    /// Ctrl+S (save), F12 (save as) and Ctrl+W / Ctrl+F4 (close). A handler that returns true has handled the
    /// shortcut, and the key does not reach Office.
    /// </summary>
    public class OfficeKeyboardHook
    {
        public delegate bool OfficeShortcutEventHandler();

        public event OfficeShortcutEventHandler OpenShortcutDown;
        public event OfficeShortcutEventHandler SaveShortcutDown;
        public event OfficeShortcutEventHandler SaveAsShortcutDown;
        public event OfficeShortcutEventHandler CloseShortcutDown;

        private delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        private static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, uint dwThreadId);

        [DllImport("user32.dll")]
        private static extern bool UnhookWindowsHookEx(IntPtr hhk);

        [DllImport("user32.dll")]
        private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("kernel32.dll")]
        private static extern uint GetCurrentThreadId();

        private const int WH_KEYBOARD = 2;
        private const long KEY_UP_FLAG = 0x80000000;

        private readonly HookProc m_hookProc;
        private IntPtr m_hook = IntPtr.Zero;

        /// <summary>Hooks the keyboard of the calling (Office UI) thread; where Windows' hooks are missing, none.</summary>
        public OfficeKeyboardHook()
        {
            m_hookProc = HookCallback;
            try
            {
                m_hook = SetWindowsHookEx(WH_KEYBOARD, m_hookProc, IntPtr.Zero, GetCurrentThreadId());
            }
            catch (Exception e)
            {
                ScopesLogger.WriteWarnException(e, "OfficeKeyboardHook, keyboard hook not available");
            }
        }

        public void Unhook()
        {
            if (m_hook == IntPtr.Zero)
                return;
            UnhookWindowsHookEx(m_hook);
            m_hook = IntPtr.Zero;
        }

        /// <summary>A key pressed in Office, with the modifier keys down: true when a handler took it over.</summary>
        public bool KeyDown(Keys keyData)
        {
            Keys key = keyData & Keys.KeyCode;
            bool control = (keyData & Keys.Control) == Keys.Control;
            bool others = (keyData & (Keys.Shift | Keys.Alt)) != 0;
            OfficeShortcutEventHandler handler = null;
            if (control && !others && key == Keys.O)
                handler = OpenShortcutDown;
            else if (control && !others && key == Keys.S)
                handler = SaveShortcutDown;
            else if (!control && !others && key == Keys.F12)
                handler = SaveAsShortcutDown;
            else if (control && !others && (key == Keys.W || key == Keys.F4))
                handler = CloseShortcutDown;
            return handler != null && handler();
        }

        private IntPtr HookCallback(int code, IntPtr wParam, IntPtr lParam)
        {
            if (code >= 0 && (lParam.ToInt64() & KEY_UP_FLAG) == 0 && KeyDown((Keys)wParam.ToInt32() | Control.ModifierKeys))
                return (IntPtr)1;
            return CallNextHookEx(m_hook, code, wParam, lParam);
        }
    }
}
