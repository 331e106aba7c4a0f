/*
 * Declares contracts for processing hooked window handles, linking back to the owning WinHooks,
 * and being notified on unhook.
 */
using System;

using System.Windows.Forms;

namespace ODMAManagedArx.MgdUtils
{
    public interface IHook
    {
        void ProcessWindow(IntPtr hwnd);
        WinHooks WinHook { set; get; }
    }

    public interface IUnhookHandler
    {
        void OnUnhook();
    }
}
