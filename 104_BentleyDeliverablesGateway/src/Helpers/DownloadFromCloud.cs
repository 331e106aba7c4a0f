/*
 * Downloads an Azure blob to a local file and reports throttled progress while it runs.
 * DownloadBlobAsync first reads the blob's attributes to learn its length. That length is logged
 * and passed to a private ProgressHandler, which turns the storage client's byte counts into
 * percentages and forwards some of them to the caller's callback. After the transfer, the callback
 * is called once more with the full length.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Azure.Storage.Core.Util;
using System.IO;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public static class DownloadFromCloud
    {
        static readonly TimeSpan PROGRESS_REFRESH_INTERVAL = TimeSpan.FromMilliseconds(500);

        /// <summary>
        /// Percent is rounded to an int, e.g. 1000 of 2000 bytes gives 50. A report is dropped only
        /// when the percent equals the last one sent and less than 500 ms have passed since then.
        /// </summary>
        private class ProgressHandler : IProgress<StorageProgress>
        {
            readonly long m_totalSize;
            readonly Action<long, long> m_onProgress;
            int m_lastProgress = -1;
            DateTime m_lastProgressOn = DateTime.MinValue;

            internal ProgressHandler(long totalSize, Action<long, long> onProgress)
            {
                m_totalSize = totalSize;
                m_onProgress = onProgress;
            }

            public void Report(StorageProgress value)
            {
                var bytesSent = value.BytesTransferred;
                var progress = Convert.ToInt32(100.0 * bytesSent / m_totalSize);
                var now = DateTime.Now;
                if (m_lastProgress == progress && now - m_lastProgressOn < PROGRESS_REFRESH_INTERVAL)
                    return;
                m_lastProgress = progress;
                m_lastProgressOn = now;
                // The callback runs on the thread pool and is not awaited.
                Task.Run(() => m_onProgress(bytesSent, m_totalSize)).ConfigureAwait(false);
            }
        }
        public static async Task<long> DownloadBlobAsync(ILogContext logContext, string uri, String localFile, Action<long, long> onProgress, System.Threading.CancellationToken cancellationToken)
        {
            var block = new CloudBlockBlob(new Uri(uri))
            {
                Properties = { ContentType = "application/json" }
            };
            // This is a synchronous call; it fills Properties.Length, which the progress math
            // needs.
            block.FetchAttributes();
            var blobLength = block.Properties.Length;
            logContext?.Log($"Downloading {localFile} from the cloud  ({blobLength} bytes)");
            await block.DownloadToFileAsync(localFile, FileMode.Create, Microsoft.Azure.Storage.AccessCondition.GenerateEmptyCondition(), new Microsoft.Azure.Storage.Blob.BlobRequestOptions(), new Microsoft.Azure.Storage.OperationContext(), new ProgressHandler(blobLength, onProgress), cancellationToken).ConfigureAwait(false);
            // This reports completion directly, since the handler may have dropped the last
            // update.
            onProgress(blobLength, blobLength);
            logContext?.Log($"Completed download of {localFile} from the cloud ({blobLength} bytes)");
            return blobLength;
        }
    }
}
