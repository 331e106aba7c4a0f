/*
 * Holds the state of one browser download tracked by FileDownloadHandler: the CefSharp callbacks
 * that continue, pause, resume or cancel it, its name and location, its temporary folder id and
 * its flags. Dispose releases whichever callbacks are still set and not yet disposed.
 */
using CefSharp;
using System;
using System.Diagnostics.CodeAnalysis;

namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    [SuppressMessage("Microsoft.Performance", "CA1812")]
    [SuppressMessage("Microsoft.Performance", "CA1811")]
    public class ActiveDownload : IDisposable
    {
        /// <summary>
        /// Replaced on each OnDownloadUpdated and cleared on completion, after which pause, resume
        /// and cancel requests fail.
        /// </summary>
        public IDownloadItemCallback DownloadCallback { get; set; }
        /// <summary>
        /// Set by OnBeforeDownload and used by StartDownload to decide where the file goes.
        /// </summary>
        public IBeforeDownloadCallback BeforeDownloadContinue { get; set; }

        public string SuggestedFileName { get; set; }
        public string DownloadedFileLocation { get; set; }

        /// <summary>
        /// Guid.Empty unless StartDownload put the file in a temporary folder; cleanup removes the
        /// folder only when it is set.
        /// </summary>
        public Guid DownloadedFolderId { get;  set; }
        /// <summary>
        /// When true, the file is opened as soon as OnDownloadUpdated reports completion.
        /// </summary>
        public bool RunOnDownload { get;  set; }
        public ActiveDownloadStatus Status { get;  set; }
        public bool IsPaused { get; set; }

        private bool m_disposedValue;

        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                if (disposing)
                {
                    if (DownloadCallback != null && !DownloadCallback.IsDisposed)
                    {
                        DownloadCallback.Dispose();
                    }
                    if (BeforeDownloadContinue != null && !BeforeDownloadContinue.IsDisposed)
                    {
                        BeforeDownloadContinue.Dispose();
                    }
                }

                m_disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
    }
}
