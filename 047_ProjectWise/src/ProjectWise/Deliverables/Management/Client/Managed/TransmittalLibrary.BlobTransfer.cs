/*
 * Moves transmittal files between the local disk and cloud blob storage. Upload runs FileUploader
 * over the exported documents, largest first, with a semaphore capping how many run at once. On
 * out-of-memory failures it calls itself again with half the RAM budget and half the threads.
 * Download picks a free temp-folder name, then fetches the blob on a pool thread while reporting
 * progress. It falls back to a package-item lookup when there is no URL or the storage call fails.
 * A third method starts a server operation and polls it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using BTSTypes;
using BTSTypes.Operations;
using BRIRIBEX.Model.Enum;
using WSGSharp;
using BtsAudit;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage;
using Bentley.Bts.Utilities.AsyncBridge;

using ProjectWise.Deliverables.Management.Client.Managed.RefHealing;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    /// <summary>
    /// Manages transmittals.  Responsible for packaging documents,
    /// and importing/exporting transittal packages.
    /// </summary>
    public partial class TransmittalLibrary
    {

        /// <summary>
        /// Returns one ExternalFileMapping per document, pairing its PackageItemId with the FileId
        /// from FileUploader, in completion order rather than list order; an empty list yields an
        /// empty result.
        /// </summary>
        private async Task<List<ExternalFileMapping>> UploadPWDocumentsToBlobStorageInParallel(ILogContext logScope, string bentleyConnectKey, List<ProjectWiseFileExport.Result> documentList, CancellationToken parentToken, int maxRamUsageForAllThreads, int? threadCountForFiles = null, int retryCounter = 0)
        {
            logScope.Log("UploadPWDocumentsToBlobStorageInParallel BC: {0}, RamLimit: {1}, ThreadCount: {2}, RetryCounter: {3}", bentleyConnectKey, maxRamUsageForAllThreads, threadCountForFiles, retryCounter);
            var packageItemIdToNewFileIds = new List<ExternalFileMapping>(documentList.Count);
            
            // Deferred query: each file's length is read from disk once, when ToList runs on the
            // next step.
            var fileSizeDictionary = documentList.Select(document =>
            {
                FileInfo info = new FileInfo(document.Path);
                return new Tuple<ProjectWiseFileExport.Result, long>(document, info.Length);
            });

            var orderedDocumentList = fileSizeDictionary.OrderByDescending(x => x.Item2).ToList();

            // Up to four uploads run at once, fewer for short lists. With three or four, a largest
            // file over 2147483648 bytes drops the count to two. For example, five files with the
            // biggest at 3 GiB give Min(5,4)=4, then 2. A threadCountForFiles passed in by a retry
            // overrides all of this.
            int numberOfThreads = Math.Min(orderedDocumentList.Count, 4);
            if (numberOfThreads > 2)
            {
                if (orderedDocumentList.Select(x => x.Item2).First() > 2147483648L) { numberOfThreads=2;}
            }
            if (threadCountForFiles != null) { numberOfThreads = threadCountForFiles.Value;}



            // Linked token: cancelling the caller's token stops these uploads, while the
            // out-of-memory path can cancel this attempt alone without touching the caller's
            // token.
            var localTokenSource = CancellationTokenSource.CreateLinkedTokenSource(parentToken);
            var localToken = localTokenSource.Token;

            try
            {
                using (var semaphore = new SemaphoreSlim(numberOfThreads))
                {
                    var tasks = new List<Task>();
                    logScope.Log("Parallel FileUploader.UploadFile (max {0} instances)", numberOfThreads);

                    foreach (var document in orderedDocumentList)
                    {
                        // Cancellation is checked before each file, so no new upload starts once
                        // either token is cancelled.
                        localToken.ThrowIfCancellationRequested();

                        logScope.Log("FileUploader.UploadFile ({0})", document.Item1.Path);

                        // Each upload gets an equal share of the RAM budget; for example, 1000
                        // over 4 threads gives 250 per file.
                        var maxMemoryRamForOneThread = maxRamUsageForAllThreads / numberOfThreads;
                        // Waiting here keeps at most numberOfThreads uploads running; the largest
                        // files start first because the list is sorted by size, descending.
                        await semaphore.WaitAsync(localToken);
                        var task = FileUploader.UploadFile(logScope, this.m_wsgClient, bentleyConnectKey, Path.GetFileName(document.Item1.Path), document.Item1.Path, maxMemoryRamForOneThread, localToken)
                            .ContinueWith(x =>
                            {
                                // The slot is freed before GetResult, so a failed upload still
                                // releases it; GetResult then rethrows the upload's own exception
                                // into this continuation's task.
                                semaphore.Release(); // Release the semaphore in a continuation
                                var fileId = x.GetAwaiter().GetResult();
                                // Continuations run concurrently, so additions to the shared
                                // result list are serialized.
                                lock (packageItemIdToNewFileIds)
                                {
                                    packageItemIdToNewFileIds.Add(new ExternalFileMapping { PackageItemId = document.Item1.PackageItemId, FileId = fileId });
                                }
                            }, localToken);

                        tasks.Add(task);
                    }
                    // Awaiting rethrows only the first failure, so the filter rethrows the whole
                    // AggregateException for the catch below to inspect every inner exception. A
                    // cancelled WhenAll has no Exception, and its cancellation passes straight
                    // out.
                    var allTasks = Task.WhenAll(tasks);
                    try
                    {
                        await allTasks;
                    }
                    catch (Exception) when (allTasks.Exception != null)
                    {
                        throw allTasks.Exception;
                    }
                    logScope.Log("All files were successfully uploaded.");
                    return packageItemIdToNewFileIds;
                }
            }
            catch (AggregateException ae)
            {
                // Firstly, in any case, dispose all resources, collect garbage, etc.
                // In case the exception comes from FileUploader, the Upload task is usually disposed,
                // but not all HttpClients etc are.  And that's why this method is recursive.

                // Then, based on the exception type
                //  1) If the exception is caused by something else than OutOfMemoryException, rethrow it to display it to user and return from the method
                if (ae.InnerExceptions.All<Exception>(x => x.GetType() != typeof(OutOfMemoryException)))
                {
                    // When no inner exception is an OutOfMemoryException, each one is logged and a
                    // displayable upload error is thrown, with no retry.
                    logScope.Log("UploadPWDocumentsToBlobStorageInParallel - Caught something else, than OutOfMemory exception. Don't know what to do with it.");
                    foreach (var x in ae.InnerExceptions)
                    {
                        logScope.Log("UploadPWDocumentsToBlobStorageInParallel - Caught inner exception: " + x);
                    }
                    throw new TransmittalTypes.ExceptionForDisplay(Properties.Resources.Error_UploadFailed_ManualRetry, ae);
                }

                // Setting values to start retrying with smaller amount of threads and smaller RAM consumption
                localTokenSource.Cancel(); // Load balancer resets all connections after 3 minutes.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                logScope.Log("UploadPWDocumentsToBlobStorageInParallel has failed for {0} time in a row. With MaxRAM: {1} and threads for files: {2}\n{3}", retryCounter, maxRamUsageForAllThreads, numberOfThreads, ae.Message);

                // retryCounter starts at 0 and grows by one per retry, so an out-of-memory failure
                // on the fifth attempt, with a counter of 4, becomes a displayable error.
                if (retryCounter > 3)
                {
                    throw new TransmittalTypes.ExceptionForDisplay(Properties.Resources.Error_UploadFailed_OutOfMemory, ae);
                }

            }

            // Only the out-of-memory path reaches this point, since success returns inside the try
            // and other failures throw. The wait uses the caller's token, so cancelling it still
            // ends the retrying.
            await Task.Delay(TimeSpan.FromSeconds(10), parentToken);  // - Azure storage load balancer probably needed this for "no data received on TCP conn for 3 minutes" error
            GC.Collect();
            GC.WaitForPendingFinalizers();
            retryCounter += 1;

            // Each retry halves both limits, and threads never go below one. Starting at RAM 1000
            // with 4 threads, the retries run with 500/2, 250/1, 125/1 and 62/1.
            var newMaxRamUsageForAllThreads = maxRamUsageForAllThreads / 2;
            var newThreadCountForFiles = Math.Max(1, numberOfThreads / 2);
            logScope.Log("UploadPWDocumentsToBlobStorageInParallel has failed with MaxRAM: {0} and threads for files: {1}\nRetrying with MaxRAM: {2} and threadCount: {3}", maxRamUsageForAllThreads, numberOfThreads, newMaxRamUsageForAllThreads, newThreadCountForFiles);
            // The whole original documentList is uploaded again on each retry, including files the
            // failed attempt may already have sent.
            return await this.UploadPWDocumentsToBlobStorageInParallel(logScope, bentleyConnectKey, documentList, parentToken, newMaxRamUsageForAllThreads, newThreadCountForFiles, retryCounter);
        }

        /// <summary>
        /// Downloads the file into the temp folder
        /// </summary>
        /// <param name="name">Name to be used for the file - not affected by the URL content</param>
        public async Task<string> DownloadFileAsync(ILogContext logScope, DownloadFileUri fileUrl,
                                        string name,
                                        Action<DownloadFileUri /*fileUrl*/, long /*bytesRead*/, long /*totalBytes*/>
                                        progressCallback,
                                        bool defaultToCrud = true,
                                        CancellationToken? token = null)
        {
            string path = "";

            // With a URL, the blob download is tried first; without one, a DocumentId is required
            // for the lookup further down.
            if (!string.IsNullOrEmpty(fileUrl.FileUrl))
            {
                // allow up to 100 copies of the same file
                for (int c = 0; c <= 100; c++)
                {
                    // Each run of characters from the pattern's set (slashes, colon, question
                    // mark, asterisk, quote, underscore and others) collapses to one underscore;
                    // for example, a/b:c.dgn becomes a_b_c.dgn.
                    string theName = Regex.Replace(name, "([\\\\~#%&*{}/:<>?|\"_])+", "_");
                    if (c > 0)
                    {
                        theName = String.Format("{0} ({1}){2}",
                                                Path.GetFileNameWithoutExtension(theName),
                                                c,
                                                Path.GetExtension(theName));
                        // "file (1).dgn"
                    }
                    path = Path.Combine(Path.GetTempPath(), theName);

                    // An existing file with this name is deleted and the name reused; if deletion
                    // fails, the next numbered name is tried. If all 101 names fail, the last one,
                    // with (100), is still used.
                    if (System.IO.File.Exists(path))
                    {
                        try
                        {
                            System.IO.File.Delete(path);
                            break;
                        }
                        catch (SystemException)
                        {
                            // Ignore, re-run the loop to create a new name.
                        }
                    }
                    else
                    {
                        break;
                    }
                }

                var bb = new CloudBlockBlob(new Uri(fileUrl.FileUrl));
                bb.Properties.ContentType = "application/json";

                SetProfilingActionMilestone("DownloadFile: entry");
                try
                {
                    // Perform a blocking download.
                    await Task.Run(() =>
                    {
                        // This runs inside Task.Run, so the wait on the reset event below blocks a
                        // pool thread rather than the caller's.
                        var transferDownload = new BlobTransfer();

                        // Report progress and check for cancelation.
                        transferDownload.TransferProgressChanged += (sender, e) =>
                        {
                            // The token is only looked at when progress is reported, and it asks
                            // the transfer to cancel rather than throwing here.
                            if (token != null)
                            {
                                if (token.Value.IsCancellationRequested)
                                {
                                    transferDownload.CancelAsync();
                                }
                            }

                            if (progressCallback != null)
                            {
                                // The event's BytesSent and TotalBytesToSend are passed on as
                                // bytes read and total bytes.
                                progressCallback(fileUrl, e.BytesSent, e.TotalBytesToSend);
                            }
                        };

                        var resetEvent = new ManualResetEvent(false);
                        // Signal when download is complete
                        transferDownload.TransferCompleted += (sender, e) => resetEvent.Set();
                        logScope.Log("DownloadBlobAsync ({0})", path);
                        transferDownload.DownloadBlobAsync(bb, path);

                        // This blocks until TransferCompleted fires, so ThrowIfFailed is only
                        // called after the transfer has ended.
                        resetEvent.WaitOne();

                        transferDownload.ThrowIfFailed();
                    }).ConfigureAwait(false);
                    SetProfilingActionMilestone("DownloadFile: finish");

                    // Return the path
                    return path;
                }
                catch (StorageException)
                {
                    // The download URL is probably a CRUD — Entity.svc — URL or is otherwise invalid.
                    if (defaultToCrud == false)
                    {
                        // With defaultToCrud false, a storage failure propagates; otherwise
                        // execution drops to the package-item lookup below.
                        throw;
                    }
                }
            }
            else
            {
                // If not then try getting the file from CRUD, and also setting the file's URL
                // for future use

                if (fileUrl.DocumentId == Guid.Empty)
                {
                    throw new ArgumentException(nameof(fileUrl));
                }
            }

            // Otherwise just download from CRUD

            BTSTypes.File file;
            // Incoming and outgoing items are looked up in separate sets by connect key and
            // DocumentId, asking only for the file's name, id and URL.
            if (fileUrl.IsIncoming)
            {
                logScope.Log("Client.IncomingPackageItems.Get ({0}, {1})",
                                fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId);
                var itemResp = m_wsgClient.IncomingPackageItems.Get(fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId,
                                    it => new
                                    {
                                        it.File.Name,
                                        it.File.Id,
                                        it.File.Url
                                    });
                file = itemResp.File;
            }
            else
            {
                logScope.Log("Client.OutgoingPackageItems.Get ({0}, {1})",
                                fileUrl.PackageId.BentleyConnectKey, fileUrl.DocumentId);
                var itemResp = m_wsgClient.OutgoingPackageItems.Get(fileUrl.PackageId.BentleyConnectKey,
                                    fileUrl.DocumentId,
                                    it => new
                                    {
                                        it.File.Name,
                                        it.File.Id,
                                        it.File.Url
                                    });
                if (itemResp == null)
                {
                    throw new System.IO.FileNotFoundException();
                }
                file = itemResp.File;
            }

            // Set file's URL so it will be cached for future calls
            fileUrl.FileUrl = file.Url;

            // The lookup's URL has been stored on fileUrl, and DownloadFile is called with the
            // server's file name in place of name and with defaultToCrud false.
            return DownloadFile(logScope, fileUrl, file.Name, progressCallback, false, token);
        }

        private async Task<GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsync(ILogContext logScope, 
            string externalId, FileSourceType type, int revision, string altExtId, CancellationToken ct)
        {
            logScope.Log("Client.Operations.StartGetOrganizationWideRelatedItemsInfo ({0})", externalId);
            // The operation is started first, and its Finish call is then polled every 300 ms for
            // as long as the response carries a TaskId.
            var taskId = m_wsgClient.Operations.StartGetOrganizationWideRelatedItemsInfo(externalId, type, revision, altExtId);

            logScope.Log("Client.Operations.FinishGetOrganizationWideRelatedItemsInfo ({0})", taskId);
            var response = m_wsgClient.Operations.FinishGetOrganizationWideRelatedItemsInfo(taskId);

            // Cancelling during the delay throws from Task.Delay. Cancelling between polls ends
            // the loop, and the check after it throws rather than returning a response that still
            // has a TaskId.
            while (response.TaskId.HasValue && !ct.IsCancellationRequested)
            {
                await Task.Delay(300, ct);

                logScope.Log("Client.Operations.FinishGetOrganizationWideRelatedItemsInfo ({0})", taskId);
                response = m_wsgClient.Operations.FinishGetOrganizationWideRelatedItemsInfo(taskId);
            }

            ct.ThrowIfCancellationRequested();
            return response;
        }
    }
}
