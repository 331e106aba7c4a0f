/*
 * Runs server-side document downloads in the background, at most four at a time, and reports
 * progress, completion and errors through a callback handler. StartDocumentDownload records each
 * request with its own cancellation token source in CurrentDownloads and starts CreateDownloadTask
 * without waiting for it. The task waits for a semaphore slot, downloads into a new temporary
 * folder and registers the folder and the file with the path storage. CancelDownloadByDocumentId
 * only signals a token, while CleanupByPathId also removes the record and deletes its file through
 * the storage. Each lookup and change of the list's contents is made under a lock on the list, and
 * Dispose cancels every token and sets the list to null.
 */
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.WebUI.ErrorHandling;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.Deliverables.WebUI.Downloads
{
    internal class DocumentDownloadProcessor : IDocumentDownloadProcessor, IDisposable
    {
        private readonly ILogger m_logger;
        private readonly IDocumentDownloadCallbackHandler m_callbacks;
        /// <summary>
        /// Shared by every download task; Dispose disposes it even while tasks may still be
        /// releasing it.
        /// </summary>
        private readonly SemaphoreSlim m_semaphore;
        private readonly ISessionManager m_pwSessionManager;
        private readonly IDocumentDownloadPathStorage m_documentDownloadPathStorage;

        public string Id { get; }
        /// <summary>
        /// Records are added by StartDocumentDownload and removed only by CleanupByPathId;
        /// cancelling leaves them in place, and Dispose sets the property to null.
        /// </summary>
        public List<DocumentDownloading> CurrentDownloads { get; private set; } = new List<DocumentDownloading>();
        private bool m_disposedValue;

        public DocumentDownloadProcessor(string id, ISessionManager pwSessionManager, IDocumentDownloadCallbackHandler callbacks, IDocumentDownloadPathStorage documentDownloadPathStorage, ILogger logger)
        {
            m_documentDownloadPathStorage = documentDownloadPathStorage;
            Id = id;
            // Four slots bound how many downloads run at once; later requests wait in WaitAsync
            // until a running one releases its slot.
            m_semaphore = new SemaphoreSlim(4);
            m_pwSessionManager = pwSessionManager;
            m_logger = logger;
            m_callbacks = callbacks;
        }

        public void StartDocumentDownload(Guid documentId)
        {
            m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId})");
            // One token source per download, so each can be cancelled on its own; Dispose cancels
            // and disposes them all.
            var thrObjects = new CancellationTokenSource();
            var docId = new DocumentDownloading
            {
                documentId = documentId,
                tokenSource = thrObjects
            };
            lock (CurrentDownloads)
            {
                CurrentDownloads.Add(docId);
            }
            // Not awaited: the call returns once the work is queued, and failures reach the client
            // through the callbacks attached in CreateDownloadTask, not through this method.
            CreateDownloadTask(docId, documentId, thrObjects.Token).ConfigureAwait(false);
        }

        /// <summary>
        /// Awaiting Task.Run yields the lambda's own Task without unwrapping it, so rtn completes
        /// only when the download finishes, fails or is cancelled; the value returned is whichever
        /// continuation below runs.
        /// </summary>
        public async Task<Task> CreateDownloadTask(DocumentDownloading documentProcess, Guid documentId, CancellationToken token)
        {
            Task rtn = await Task.Run<Task>(async () =>
            {
                // Cancelling while waiting throws here, before the try, so a slot is never
                // released that was not taken; the task then ends as cancelled.
                await m_semaphore.WaitAsync(token).ConfigureAwait(false);
                try
                {
                    m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Semaphore acquired.");

                    // The session activation and the downloader are both disposed when the block
                    // exits, also on an exception.
                    using (m_pwSessionManager.Activate())
                    using (var downloader = new DocumentDownloader())
                    {
                        m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Created downloader");
                        // Cancellation is checked only before and after DownloadDocument, which
                        // receives no token, so a cancel during the transfer takes effect once the
                        // transfer returns.
                        token.ThrowIfCancellationRequested();
                        var tempDir = downloader.CreateNewTempDir();
                        var tempDirId = m_documentDownloadPathStorage.AddDirectory(tempDir);
                        m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Directory created: {tempDirId} - {tempDir}");
                        // Progress is reported only twice: -1 before the transfer and 100 after
                        // it.
                        m_callbacks.OnDocumentDownloadProgress(documentId, -1);
                        m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Starting download");
                        var downloadedPath = downloader.DownloadDocument(documentId, tempDir);
                        m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Download completed");
                        // A download cancelled during the transfer stops here, before its file is
                        // registered or completion is reported.
                        token.ThrowIfCancellationRequested();
                        m_callbacks.OnDocumentDownloadProgress(documentId, 100);
                        var downloadedPathId = m_documentDownloadPathStorage.AddFile(downloadedPath);
                        // Kept on the record so CleanupByPathId and Dispose can delete the file by
                        // its storage id.
                        documentProcess.downloadedPathId = downloadedPathId;
                        documentProcess.downloadedPath = downloadedPath;
                        m_callbacks.OnDocumentDownloadComplete(documentId, downloadedPathId);
                        return;
                    }
                }
                finally
                {
                    try
                    {
                        // Dispose may already have disposed the semaphore while this task ran; the
                        // ObjectDisposedException is ignored so the download's own outcome is what
                        // gets reported.
                        m_semaphore.Release();
                    }
                    catch (ObjectDisposedException)
                    {
                    }
                }
            }, token).ConfigureAwait(false);

            // Runs when the download task faults or is cancelled; an OperationCanceledException
            // from WaitAsync or ThrowIfCancellationRequested leaves the async task Canceled, so it
            // takes the cancelled branch below.
            var failed = rtn.ContinueWith(t =>
            {
                if (t.Status == TaskStatus.Faulted && t.Exception != null)
                {
                    m_logger.LogError($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Download has failed. ex: {t.Exception}");
                    m_callbacks.OnDocumentDownloadError(documentId, ErrorForJs.CreateFromEx(t.Exception));
                    return;
                }
                m_logger.LogWarning($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(StartDocumentDownload)}({documentId}) - Download was cancelled.");
                m_callbacks.OnDocumentDownloadError(documentId, new ErrorForJs(ErrorType.Pwdm, PwdmErrorId.Cancelled, "Download was cancelled", null));
            }, CancellationToken.None, TaskContinuationOptions.NotOnRanToCompletion, TaskScheduler.Default);

            // An empty continuation that exists only so WhenAny has a task that completes on
            // success; whichever of the two does not match the outcome is cancelled by its
            // continuation options.
            var succeeded = rtn.ContinueWith(t =>
            {
            }, CancellationToken.None, TaskContinuationOptions.OnlyOnRanToCompletion, TaskScheduler.Default);

            return await Task.WhenAny(failed, succeeded).ConfigureAwait(false);
        }

        public bool CancelDownloadByDocumentId(Guid documentId)
        {
            m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(CancelDownloadByDocumentId)}({documentId})");
            DocumentDownloading download;
            lock (CurrentDownloads)
            {
                // Only the first record with this id is found, so if the same document was started
                // twice only that one is cancelled.
                download = CurrentDownloads.FirstOrDefault(c => c.documentId == documentId);
            }
            if (download == null)
            {
                m_logger.LogWarning($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(CancelDownloadByDocumentId)}({documentId}) - Not found {documentId}");
                return false;
            }
            m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(CancelDownloadByDocumentId)}({documentId}) - Cancelling for document {download.documentId}");
            // Only signals the token; the record stays in CurrentDownloads until CleanupByPathId
            // removes it.
            download.tokenSource.Cancel();
            return true;
        }

        public bool CleanupByPathId(Guid? documentPathId)
        {
            m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(CleanupByPathId)}({documentPathId})");
            // A null id means: clean up every recorded download.
            if (!documentPathId.HasValue)
            {
                List<Guid> ids;
                lock (CurrentDownloads)
                {
                    // The ids are copied under the lock so the list is not enumerated while the
                    // recursive calls below remove records from it.
                    ids = CurrentDownloads.Select(d => d.documentId).ToList();
                }
                // ToList runs the cleanup for every id before All checks the results, so one
                // failure does not skip the rest; the result is true only if every deletion
                // succeeded, and true for an empty list.
                return ids.Select(id => CleanupByPathId(id)).ToList().All(s => s);
            }

            DocumentDownloading download;
            lock (CurrentDownloads)
            {
                // Matches on documentId, the same Guid that StartDocumentDownload received.
                download = CurrentDownloads.FirstOrDefault(c => c.documentId == documentPathId);
                if (download == null)
                {
                    m_logger.LogInformation($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(CleanupByPathId)}({documentPathId}) - download not found");
                    return false;
                }
                // Removed under the same lock as the lookup, so two concurrent cleanups cannot
                // both take the same record.
                CurrentDownloads.Remove(download);
            }
            // A download that is still running is cancelled so it stops before it registers a
            // file.
            if (!download.tokenSource.IsCancellationRequested)
            {
                m_logger.LogTrace($"{nameof(DocumentDownloadProcessor)}[{Id}].{nameof(CleanupByPathId)}({documentPathId}) - cancelling token source");
                download.tokenSource.Cancel();
            }
            // The result is what the storage's RemoveFile returns for the recorded
            // downloadedPathId.
            return TryDeleteSingleFile(download);
        }

        private void TryToDeleteFiles()
        {
            lock (CurrentDownloads)
            {
                // The list lock is held while each file is removed through the storage.
                CurrentDownloads.ForEach(item =>
                {
                    TryDeleteSingleFile(item);
                });
            }
        }

        private bool TryDeleteSingleFile(DocumentDownloading doc)
        {
            return m_documentDownloadPathStorage.RemoveFile(doc.downloadedPathId);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                // Only a call from Dispose() cancels and disposes the token sources and the
                // semaphore; when the finalizer runs, only the files are removed.
                if (disposing)
                {
                    lock (CurrentDownloads)
                    {
                        CurrentDownloads.ForEach(d =>
                        {
                            // Cancel comes before Dispose so running tasks see the request at
                            // their next check.
                            d.tokenSource.Cancel();
                            d.tokenSource.Dispose();
                        });
                    }
                    m_semaphore.Dispose();
                }

                // Runs on both paths, so the downloaded files are removed even when only the
                // finalizer runs.
                TryToDeleteFiles();
                CurrentDownloads = null;
                m_disposedValue = true;
            }
        }

        ~DocumentDownloadProcessor()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: false);
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
    }
}
