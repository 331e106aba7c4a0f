/*
 * Declares the window hook contract: IHook processes each window handle and holds its WinHooks
 * owner, and IUnhookHandler exposes an OnUnhook callback.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using Window = System.Windows.Window;
using Autodesk.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;

namespace ProjectPlugin.Utils
{
    public interface IHook
    {
        void ProcessWindow(IntPtr hwnd);
        WinHooks WinHook { get; set; }
    }

    public interface IUnhookHandler
    {
        void OnUnhook();
    }


}
