/*
 * Runs window-creating actions on one shared background STA thread, which owns a zero-size hidden
 * window and its dispatcher loop. InvokeWindowCreation awaits Initialize, which starts that thread
 * once and returns a task the thread completes when the hidden window exists. The action then runs
 * through that window's dispatcher, and closing the window shuts the dispatcher down.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Lang;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.Common.WindowHandling
{
    /// <summary>
    /// Helpermethod for handling the creation of WPF-windows.
    /// This uses an approach with a hidden WPF-window to ensure
    /// segregation between different instances of WPF.
    /// </summary>
    public static class CustomUIThreadHandler
    {
        /// <summary>
        /// Completed by the UI thread once the hidden window exists; it also serves as the lock
        /// object for start-up.
        /// </summary>
        private static TaskCompletionSource<bool> s_tcs = new TaskCompletionSource<bool>();
        private static Window s_ghostWindow;
        private static Thread s_thread;

        /// <summary>
        /// Redirects the creation and Show-call for window containing parameter action to a custom UI thread to
        /// avoid problems with thread-segregation.
        /// </summary>
        /// <param name="action">The action.</param>
        public static async Task InvokeWindowCreation(Action action)
        {
            ILogger<Window> logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<Window>>();
            using var _ = logger.BeginScope("InvokeWindowCreation");

            logger.LogTrace("CustomUIThreadHandler.InvokeWindowCreation");

            await Initialize().ConfigureAwait(false);

            // Invoke blocks the caller until the action has finished on the custom UI thread, so
            // any windows it creates belong to that thread.
            s_ghostWindow?.Dispatcher.Invoke(action);
        }

        private static Task Initialize()
        {
            ILogger<Window> logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<Window>>();
            using var _ = logger.BeginScope("Initialize");

            lock (s_tcs)
            {
                // Both fields are checked, so the thread starts at most once and later calls get
                // the same task.
                if (s_ghostWindow == null && s_thread == null)
                {
                    s_thread = new Thread(() =>
                    {
                        logger.LogTrace("Creating ghost window");
                        s_ghostWindow = new Window
                        {
                            Height = 0d,
                            Width = 0d,
                        };
                        // This is set only after the window is assigned, so callers awaiting the
                        // task find a dispatcher ready.
                        s_tcs.TrySetResult(true);

                        s_ghostWindow.Closed += (o, e) =>
                        {
                            logger.LogTrace("Closing ghost window");

                            Dispatcher.CurrentDispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
                        };
                        Dispatcher.Run();
                    });

                    // WPF windows need an STA thread, and a background thread does not keep the
                    // process alive.
                    s_thread.SetApartmentState(ApartmentState.STA);
                    s_thread.IsBackground = true;

                    logger.LogTrace("Setting custom UI thread culture to {Culture}, was {OldCulture}", UserLanguage.UICulture, s_thread.CurrentUICulture);
                    s_thread.CurrentUICulture = UserLanguage.UICulture;

                    s_thread.Start();
                }
            }

            return s_tcs.Task;
        }
    }
}
