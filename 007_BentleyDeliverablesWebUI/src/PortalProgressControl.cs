/*
 * Turns the import engine's progress and cancellation calls into notifications to the import
 * callback handler. Each stage gets a new Guid, and its string form is the id passed along with
 * later progress. CancelImport sets a flag that WasCanceled reports, and it passes the
 * cancellation to any listener that was registered.
 */
using System;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.WebUI.Handlers;

namespace Bentley.Deliverables.WebUI
{
    internal class PortalProgressControl : IProgressUI
    {
        private readonly ImportCallbackHandler m_callbackHandler;
        private bool m_isCancelled;
        private ICancellationListener m_listener;

        public PortalProgressControl(ImportCallbackHandler callbackHandler)
        {
            m_callbackHandler = callbackHandler;
        }

        public Guid StartNextStep(string stageName, ulong totalSize)
        {
            var stageId = Guid.NewGuid();
            m_callbackHandler.OnStartProgressStage(stageId.ToString(), stageName, totalSize);
            return stageId;
        }

        public bool WasCanceled()
        {
            return m_isCancelled;
        }

        public void SetProgress(Guid stageId, ulong bytesSent, ulong totalBytes)
        {
            // Progress is sent as a whole percentage: 250 of 1000 bytes gives 25, 1 of 3 gives 33.
            // A zero total counts as 100 so there is no division by zero.
            m_callbackHandler.OnProgress(stageId.ToString(), totalBytes == 0 ? 100 : Convert.ToInt32(100.0 * bytesSent / totalBytes));
        }

        public void SetCancellationListener(ICancellationListener listener)
        {
            // A later call replaces the earlier listener.
            m_listener = listener;
        }

        public void Show()
        {
            m_callbackHandler.OnShowProgress();
        }

        internal void CancelImport()
        {
            // The flag is set before the listener is told, so WasCanceled is already true when
            // cancellation spreads.
            m_isCancelled = true;
            m_listener?.SetCanceled();
        }
    }
}
