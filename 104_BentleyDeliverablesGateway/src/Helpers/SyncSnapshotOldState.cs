/*
 * Keeps the text a snapshot blob held before a save, so it can be written back if the save is not
 * completed. SaveState captures the text and the client, MarkFinished drops the text after
 * success, and Dispose restores whatever text is still held.
 */
using Azure.Storage.Blobs;
using System;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Gateway.Helpers
{
    class SyncSnapshotOldState : IDisposable
    {
        private BlobClient m_blob;
        private Func<BlobClient> m_refreshBlobFunc;

        private string m_snapshot;

        public bool IsSaved
        {
            get
            {
                return m_blob != null;
            }
        }

        /// <summary>
        /// Writes the held text back. On failure with retry set, it rebuilds the client and tries
        /// once more, and a second failure is swallowed.
        /// </summary>
        public void Dispose( bool retry )
        {
            try
            {
                SyncSnapshot.WriteStringToBlobAsync( m_blob, m_snapshot ).ConfigureAwait( false ).GetAwaiter().GetResult();
            }
            catch
            {
                // if we fail the first time we attempt to refresh the
                // bb and try again
                if (retry)
                {
                    m_blob = m_refreshBlobFunc.Invoke();
                    // but use false so that we don't end up recursing
                    Dispose( false );
                }
            }
        }

        /// <summary>
        /// Does nothing when no text is held, either because SaveState was never called or because
        /// MarkFinished ran.
        /// </summary>
        public void Dispose()
        {
            if (m_snapshot == null)
            {
                return;
            }

            Dispose( true );

            m_snapshot = null;
        }

        internal void MarkFinished()
        {
            m_snapshot = null;
        }

        public async Task SaveState( BlobClient bb, Func<BlobClient> refreshBlobFunc )
        {
            m_blob = bb;
            m_refreshBlobFunc = refreshBlobFunc;

            if (!bb.Exists())
            {
                m_snapshot = "";
                return;
            }

            string content = await SyncSnapshot.DownloadTextAsync( bb ).ConfigureAwait( false );

            m_snapshot = content;
        }
    }
}
