/*
 * Turns WebClient's event-based DownloadDataAsync into an awaitable call. A completion handler
 * settles a TaskCompletionSource with the error, the cancellation or the downloaded bytes. An
 * optional token is bridged to CancelAsync, and progress events write the reported total size into
 * the caller's wrapper.
 */
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using TransmittalLib.Helpers;
using Task = System.Threading.Tasks.Task;

namespace TransmittalLib
{
    public class TransmittalDownloadClient:WebClient
    {
        public async Task<byte[]> DownloadDataTaskAsync(Uri address, CancellationToken? ct = null, ValueWrapper< long?> fileSize = null)
        {
            var tcs = new TaskCompletionSource<byte[]>();
            DownloadDataCompletedEventHandler handler = (s, e) =>
            {
                if (e.Error != null)
                {
                    tcs.SetException(e.Error);
                }
                else if (e.Cancelled)
                {
                    tcs.SetCanceled();
                }
                else
                {
                    tcs.SetResult(e.Result);
                }
            };

            this.DownloadProgressChanged += (s, e) =>
            {
                // Progress events that report no total size (zero or less) are skipped, so
                // fileSize keeps its previous value.
                if (e.TotalBytesToReceive <= 0)
                {
                    return;
                }
                if (fileSize != null)
                {
                    fileSize.Value = e.TotalBytesToReceive;
                }
            };

            this.DownloadDataCompleted += handler;
            try
            {
                // The registration is disposed once the await finishes, so cancelling the token
                // later cannot cancel another download on this client.
                if (ct.HasValue)
                    using (ct.Value.Register(() => this.CancelAsync()))
                    {
                        this.DownloadDataAsync(address);
                        return await tcs.Task;
                    }
                this.DownloadDataAsync(address);
                return await tcs.Task;
            }
            finally
            {
                // Detaching here stops a later download on the same client from trying to settle
                // this call's completed task source.
                this.DownloadDataCompleted -= handler;
            }
        }
    }
}
