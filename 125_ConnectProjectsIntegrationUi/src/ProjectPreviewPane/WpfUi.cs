/*
 * Hosts the preview pane UI inside a caller-supplied ContentControl. Run captures that control's
 * dispatcher, builds a PreviewPaneUiRouter for the control, and queues culture setup and the
 * initial view on the UI thread. LoadPortal forwards a project id to the router through the same
 * dispatcher. Calls made from other threads are queued and return before the UI changes; calls
 * made on the UI thread run inline.
 */
using System;
using System.Globalization;
using System.Threading;
using System.Windows.Controls;
using System.Windows.Threading;

using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
{
    public class WpfUi : IDisposable
    {
        private PreviewPaneUiRouter m_uiRouter = null;
        private Dispatcher m_uiDispatcher = null;

        private WpfUi()
        {
        }

        public static WpfUi Run(ContentControl rootControl, CultureInfo cultureInfo)
        {
            if (null == rootControl)
            {
                Logging.LogError(Logging.GetMyNameSpace(typeof(WpfUi), "Run"), "Invalid parameter 'rootControl' passed to function.");
                throw new ArgumentNullException("rootControl");
            }

            // The constructor is private, so Run is the only way to get an instance and both
            // fields are always set before use.
            WpfUi newUi = new WpfUi();

            newUi.m_uiDispatcher = rootControl.Dispatcher;
            newUi.m_uiRouter = new PreviewPaneUiRouter(rootControl);

            newUi.BeginUiInvoke(() =>
            {
                // The culture is set on the dispatcher's thread, so it applies to the initial view
                // and to all later UI work on that thread.
                Thread.CurrentThread.CurrentCulture = cultureInfo;
                Thread.CurrentThread.CurrentUICulture = cultureInfo;
                newUi.m_uiRouter.ShowInitialView();
            });

            return newUi;
        }

        public void LoadPortal(Guid? connectProjectId)
        {
            BeginUiInvoke(() =>
            {
                m_uiRouter.LoadPortal(connectProjectId);
            });
        }

        public void Dispose()
        {
            // Dispose runs the router's Dispose directly on the calling thread, not through the
            // dispatcher.
            m_uiRouter.Dispose();
        }

        protected void BeginUiInvoke(Action action)
        {
            if (null == action)
            {
                Logging.LogError(Logging.GetMyNameSpace(this, "BeginUiInvoke"), "Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException("action");
            }

            // On the UI thread the action runs immediately; otherwise BeginInvoke queues it and
            // returns without waiting.
            if (m_uiDispatcher.CheckAccess())
            {
                action();
            }
            else
            {
                m_uiDispatcher.BeginInvoke(action);
            }
        }
    }
}
