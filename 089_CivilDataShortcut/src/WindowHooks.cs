using System;
using ODMAManagedArx.MgdUtils;

namespace CivilDataShortcut
{
    /// <summary>
    /// The Civil module's window hooks, which its native side named and whose bodies are Module1's: set through the
    /// ODMA plug-in's CBT hook (WinHooks) while an operation runs, they get each window that the host activates.
    /// </summary>
    internal class TaskDialogSelectiveCancelerHook : IHook
    {
        public WinHooks WinHook { get; set; }

        /// <summary>
        /// Cancels the host's task dialogs that TaskDialogChecker names (the further broken references question).
        /// </summary>
        public void ProcessWindow(IntPtr hWnd)
        {
            Module1.CancelTaskDialogSelectively(hWnd);
        }
    }

    internal class WpfWindowHook : IHook
    {
        public WinHooks WinHook { get; set; }

        /// <summary>
        /// Hands a WPF window to the window hooks of the data-shortcut library (WpfWindowHookListener).
        /// </summary>
        public void ProcessWindow(IntPtr hWnd)
        {
            Module1.ProcessWpfWindow(hWnd);
        }
    }

    /// <summary>
    /// Set by the plug-in's start for the session: as the host activates a window, the export hook takes the Civil
    /// export dialog once it is there (ExportHook.SubscribeEvents takes each dialog once).
    /// </summary>
    internal class ExportDialogHook : IHook
    {
        private readonly Presentation.IExportServices m_services;

        public ExportDialogHook(Presentation.IExportServices services)
        {
            m_services = services;
        }

        public WinHooks WinHook { get; set; }

        public void ProcessWindow(IntPtr hWnd)
        {
            Presentation.ExportHook.Instance.SubscribeEvents(m_services);
        }
    }
}
