/*
 * Downloads documents from the active datasource into a directory, either one at a time or many at
 * once with a bounded number running together. DownloadDocumentsAsync starts a task per document
 * and gates each start on a semaphore sized by the thread count. It also records a linked
 * cancellation source per document in CurrentDownloads. CreateNewTempDir gives callers a fresh
 * folder under the temp path for the files. Dispose releases the datasource.
 */
using ProjectWise;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public class DocumentDownloading
    {
        public Guid documentId;
        public CancellationTokenSource tokenSource;
        public Task task;
    }

    public class DocumentDownloader : IDisposable
    {
        // a directory name; the prefix helps identify these folders easily
        private const string c_tempGiveOutsFolder = "PwePwdmGiveOuts";

        // a list of current downloads; used to cancel, if needed
        public List<DocumentDownloading> CurrentDownloads { get; } = new List<DocumentDownloading>();

        // the datasource we're using
        private readonly Datasource m_datasource;

        // have we been disposed of?
        private bool m_disposed;

        public DocumentDownloader()
        {
            m_datasource = Datasource.CreateFromActive();
        }

        public string DownloadDocument(Guid docId, string directory)
        {
            var doc = new DocumentId(docId);
            // Fetches with the Export flag and returns the string the datasource gives back for
            // the download.
            return m_datasource.Documents.Download(doc, Documents.FetchFlags.Export, directory);
        }

        public async Task<string[]> DownloadDocumentsAsync(int threads, IEnumerable<Guid> documentsGuids, string directory, Action<Guid, int> progress, CancellationToken cancellationToken)
        {
            // With threads = 2 and five documents, the third start waits until one of the first
            // two tasks releases its slot.
            using (var semaphore = new SemaphoreSlim(threads))
            {
                var downloadTasks = new List<Task<string>>();

                foreach (var docId in documentsGuids)
                {
                    // This wait happens before each task is created, so at most the thread count
                    // is running at once.
                    await semaphore.WaitAsync(cancellationToken).ConfigureAwait(false);

                    // A per-document source linked to the caller's token means either can cancel
                    // that document.
                    var tokenSoruce = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
                    CurrentDownloads.Add(new DocumentDownloading() { documentId = docId, tokenSource = tokenSoruce });

                    downloadTasks.Add(Task.Run(() =>
                    {
                        try
                        {
                            // Cancellation is checked only here, before the download begins; it
                            // does not interrupt a download already in progress.
                            tokenSoruce.Token.ThrowIfCancellationRequested();
                            // -1 marks a started download; 100 marks a finished one.
                            progress?.Invoke(docId, -1);
                            var result = DownloadDocument(docId, directory);
                            progress?.Invoke(docId, 100);
                            return result;
                        }
                        finally
                        {
                            // Release sits in finally so a failed download still frees its slot.
                            semaphore.Release();
                        }
                    }));
                }

                // Results come back in the input order; if any task faulted, the await throws.
                return await Task.WhenAll(downloadTasks.ToArray()).ConfigureAwait(false);
            }
        }

        // creates a directory and returns the path
        public string CreateNewTempDir()
        {
            var dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), c_tempGiveOutsFolder, Guid.NewGuid().ToString());
            // CreateDirectory also creates the shared parent folder if it does not exist yet.
            System.IO.Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// The m_disposed flag makes repeated calls do nothing after the first.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposed)
            {
                if (disposing)
                {
                    m_datasource?.Dispose();
                }

                m_disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
