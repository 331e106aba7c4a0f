/*
 * Contracts for processing a window by its handle and for reacting to unhooking.
 */
using System;

namespace ProjectPlugin.Utils
{
    public interface IUnhookHandler
    {
        void OnUnhook();
    }

    public interface IHook
    {
        void ProcessWindow( IntPtr hwnd );
        WinHooks WinHook { get; set; }
    }
}
