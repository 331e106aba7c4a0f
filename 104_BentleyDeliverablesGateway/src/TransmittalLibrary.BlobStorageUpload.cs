/*
 * Uploads exported ProjectWise documents to blob storage a few at a time, and polls the server for
 * a package's related-item info. The upload sorts files largest first, picks a concurrency level
 * from the file count and the largest size, and gates FileUploader calls with a semaphore. It
 * collects package-item-to-file-id mappings as each upload completes. An OutOfMemoryException
 * cancels the batch, forces garbage collection, waits, and restarts with half the RAM budget and
 * half the threads, up to a retry limit.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Threading;
using System.Threading.Tasks;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Gateway.Connection;
using Bentley.Deliverables.Login;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using static BTSTypes.Operations;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Azure.Storage;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Gateway.RefHealing;
using Bentley.Deliverables.Gateway.Properties;


namespace Bentley.Deliverables.Gateway
{
    /// <summary>
    /// Interface to interact with the Deliverable Management Portal
    /// </summary>
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        public enum PweNavigateToPdfMarkupFrom
        {
            /// <summary>
            /// Navigate from Transmittal Details 'Your Response' columns
            /// </summary>
            MyResponses,

            /// <summary>
            /// Navigate from Transmittal Details 'Others' columns
            /// </summary>
            Responses,

            /// <summary>
            /// Navigate from Transmittal Documents
            /// </summary>
            Documents
        }

        public enum PweNavigateToPdfMarkupPackageType
        {
            Incoming,
            Outgoing
        }

        /// <summary>
        /// Returns one mapping per uploaded document, in completion order, pairing its
        /// PackageItemId with the id FileUploader returns. If the list is empty and no thread count
        /// is given, the semaphore gets zero slots, the loop never runs, and an empty list comes
        /// back.
        /// </summary>
        private async Task<List<ExternalFileMapping>> UploadPWDocumentsToBlobStorageInParallel(ILogContext logScope,
                                                                                               string bentleyConnectKey,
                                                                                               List<ProjectWiseFileExport.Result> documentList,
                                                                                               IFileProgress progress,
                                                                                               CancellationToken parentToken,
                                                                                               int maxRamUsageForAllThreads,
                                                                                               int? threadCountForFiles,
                                                                                               int retryCounter)
        {
            logScope.Log($"UploadPWDocumentsToBlobStorageInParallel BC: {bentleyConnectKey}, RamLimit: {maxRamUsageForAllThreads}, ThreadCount: {threadCountForFiles}, RetryCounter: {retryCounter}");

            using (m_logger.BeginScope(nameof(UploadPWDocumentsToBlobStorageInParallel)))
            {
                List<ExternalFileMapping> packageItemIdToNewFileIds;


                // #PTFL-9204 #PTFL-8574   We had a lot of Memory exception while uploading files to Blob, in Azure Portal
                //                         It was caused by: parallel upload, using 90% of RAM out of 7 GB = ~6GB.
                //                         When a lot of files are uploaded and something exception is thrown, then we will retry with half RAM used.
                packageItemIdToNewFileIds = new List<ExternalFileMapping>(documentList.Count);

                // Each size is read from disk through FileInfo.Length, so a missing file throws
                // here, outside the try block and before any upload starts. The descending order
                // is what the First() check below relies on to find the largest file.
                var sortedDocumentList = documentList.Select(document =>
                {
                    var fileInfo = new FileInfo(document.Path);

                    return new Tuple<ProjectWiseFileExport.Result, long>(document, fileInfo.Length);
                }).OrderByDescending(x => x.Item2).ToList();

                // On users PC we should have at least 4 GB of memory.
                // We want to use 2 threads if files to be uploaded are large.
                int threadCountForFilesLocal = Math.Min(sortedDocumentList.Count, 4);

                // The size is checked only when three or four uploads would run. If the largest
                // file exceeds 2 GiB (2,147,483,648 bytes), concurrency drops to 2. For example,
                // 10 files with a 3 GB largest give 2 threads, 10 small files give 4, and 2 files
                // give 2 regardless of size.
                if (threadCountForFilesLocal > 2)
                {
                    // If the biggest file is bigger than 2 GB, then we will use 2 threads only, to split memory allocation.
                    // 2 threads = each 1 GB of memory
                    if (sortedDocumentList.Select(x => x.Item2).First() > 2L * 1024 * 1024 * 1024)
                    {
                        threadCountForFilesLocal = 2;
                    }
                }
                
                // An explicit count replaces the computed one entirely, including on retries,
                // which pass their halved count here.
                if (threadCountForFiles != null)
                {
                    threadCountForFilesLocal = threadCountForFiles.Value;
                }

                // The linked source lets the out-of-memory path cancel the outstanding uploads
                // without canceling parentToken. A cancellation by the caller still flows into
                // localToken.
                var localTokenSource = CancellationTokenSource.CreateLinkedTokenSource(parentToken);
                var localToken = localTokenSource.Token;

                InvalidOperationException userFriendlyException = null;

                try
                {
                    // The semaphore allows a specific number of threads to run at any given time.
                    // We don't want to overload the RAM.
                    using (SemaphoreSlim semaphore = new SemaphoreSlim(threadCountForFilesLocal))
                    {
                        var taskList = new List<Task>();
                        logScope.Log("Parallel FileUploader.UploadFile (max {0} instances)", threadCountForFilesLocal);

                        foreach (var fileToUpload in sortedDocumentList)
                        {
                            var document = fileToUpload.Item1;

                            localToken.ThrowIfCancellationRequested();

                            logScope.Log("FileUploader.UploadFile ({0})", document.Path);

                            // Integer division of the overall budget: 4,000 over 3 threads gives
                            // 1,333 per file. The value is the same on every pass of the loop.
                            var ramLimitForSingleFile = maxRamUsageForAllThreads / threadCountForFilesLocal;

                            // Waits for a free slot, so at most threadCountForFilesLocal uploads
                            // are in flight at once. If localToken is canceled, the wait ends with
                            // OperationCanceledException.
                            await semaphore.WaitAsync(localToken).ConfigureAwait(false);
                            {
                                // The continuation releases the slot before anything else, so a
                                // failed upload still frees it. It then reads task.Result, which
                                // throws AggregateException for a faulted upload; that faults the
                                // continuation, and the catch below receives the exception through
                                // WhenAll.
                                var uploadTask = FileUploader.UploadFileAsync(logScope, this, bentleyConnectKey, Path.GetFileName(document.Path), document.Path, ramLimitForSingleFile, progress, localToken)
                                    .ContinueWith(task =>
                                    {
                                        // release the token when the upload is complete
                                        semaphore.Release();
                                        // Continuations finish concurrently on pool threads, so
                                        // additions to the shared list are locked on the list
                                        // itself.
                                        lock (packageItemIdToNewFileIds)
                                        {
                                            packageItemIdToNewFileIds.Add(new ExternalFileMapping
                                            {
                                                PackageItemId = document.PackageItemId,
                                                FileId = task.Result
                                            });
                                        }
                                    },
                                    localToken,
                                    TaskContinuationOptions.None,
                                    TaskScheduler.Default);

                                taskList.Add(uploadTask);
                            }
                        }

                        // Rethrows the first failed continuation's exception. If none failed but
                        // one was canceled, it throws TaskCanceledException instead.
                        await Task.WhenAll(taskList).ConfigureAwait(false);

                        return packageItemIdToNewFileIds;
                    }
                }
                catch (OperationCanceledException oce)
                {
                    m_logger.LogInformation("File uploads were canceled (either by the user or after a failed upload of a single file)");
                    m_logger.LogTrace(oce, "File uploads canceled");

                    if (userFriendlyException != null)
                    {
                        // If we get this exception, it must have been caused by a previous
                        // exception, which we were able to handle!
                        throw userFriendlyException;
                    }
                    else
                    {
                        // Don't know why this exception was thrown, so rethrow it
                        throw;
                    }
                }
                catch (AggregateException aggregateException)
                {
                    // A retry follows only if an inner exception is exactly OutOfMemoryException;
                    // a subclass counts as something else. Any other failure is logged with each
                    // of its inner exceptions and ends in a ForDisplayException that asks for a
                    // manual retry.
                    if (aggregateException.InnerExceptions.All(x => x.GetType() != typeof(OutOfMemoryException)))
                    {
                        logScope.Log("UploadPWDocumentsToBlobStorageInParallel - Caught something else, than OutOfMemory exception. Don't know what to do with it.");

                        foreach (Exception exception in aggregateException.InnerExceptions)
                        {
                            logScope.Log("UploadPWDocumentsToBlobStorageInParallel - Caught inner exception: " + exception);
                        }

                        throw (Exception)userFriendlyException
                            ?? new ForDisplayException(Resources.Error_UploadFailed_ManualRetry, aggregateException);
                    }
                    else
                    {
                        // Stops every upload still running or waiting for a slot before memory is
                        // reclaimed.
                        localTokenSource.Cancel();

                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                        // This pause observes only parentToken, so only the caller's cancellation
                        // cuts it short.
                        await Task.Delay(TimeSpan.FromSeconds(10), parentToken).ConfigureAwait(false);

                        GC.Collect();
                        GC.WaitForPendingFinalizers();

                        logScope.Log(
                            $"UploadPWDocumentsToBlobStorageInParallel has failed for {retryCounter} time in a row. " +
                            $"With MaxRAM: {maxRamUsageForAllThreads} and threads for files: {threadCountForFilesLocal}\n" +
                            $"{aggregateException.Message}");

                        // With a starting counter of 0, attempts run with counters 0 through 4,
                        // and a failure at 4 throws: five attempts in all.
                        if (retryCounter > 3)
                        {
                            throw new ForDisplayException(Resources.Error_UploadFailed_OutOfMemory, aggregateException);
                        }
                        else
                        {
                            retryCounter++;


                            // Retry the parallel upload, but with half Max RAM and half Thread Count
                            int maxRamUsage = maxRamUsageForAllThreads / 2;
                            // The thread count never drops below one: 4 threads go to 2, then 1,
                            // and stay at 1, while the RAM budget keeps halving. The whole
                            // documentList is uploaded again, including documents that had
                            // finished, into a new list.
                            int threadCountForFilesHalf = Math.Max(1, threadCountForFilesLocal / 2);

                            logScope.Log(
                                $"UploadPWDocumentsToBlobStorageInParallel has failed with MaxRAM: {maxRamUsageForAllThreads} and threads for files: {threadCountForFilesLocal}\n" +
                                $"{aggregateException.Message}\n" +
                                $"Retrying with MaxRAM: {maxRamUsage} and threadCount: {threadCountForFilesHalf}");


                            // Retry to upload documents
                            return await UploadPWDocumentsToBlobStorageInParallel(
                                logScope,
                                bentleyConnectKey,
                                documentList,
                                progress,
                                parentToken,
                                maxRamUsage,
                                threadCountForFilesHalf,
                                retryCounter).ConfigureAwait(false);
                        }
                    }
                }
            }
        }


        /// <summary>
        /// The Start and Finish calls on m_wsgClient block; only the pause between polls is
        /// awaited.
        /// </summary>
        private async Task<GetRelatedItemsInfoResponse> GetUpdatedFilesForPackage(ILogContext logScope, string externalId, FileSourceType type, int revision, string altExtId, CancellationToken ct)
        {
            logScope.Log("Client.Operations.StartGetOrganizationWideRelatedItemsInfo ({0})", externalId);
            Guid taskId = m_wsgClient.Operations.StartGetOrganizationWideRelatedItemsInfo(externalId, type, revision, altExtId);

            logScope.Log("Client.Operations.FinishGetOrganizationWideRelatedItemsInfo ({0})", taskId);
            GetRelatedItemsInfoResponse result = m_wsgClient.Operations.FinishGetOrganizationWideRelatedItemsInfo(taskId);

            // A non-null TaskId means the operation is still running, and each poll reuses the id
            // from the start call. For example, a job needing about one second gets roughly four
            // more polls.
            while (result.TaskId != null && !ct.IsCancellationRequested)
            {
                // Build Snapshot returns immediately, but in background starts
                // another task which populates TR_FILE_INFO_OF_SNAPSHOT
                // and TR_FILE_PARENTCHILD tables a only then the snapshot is ready to be processed
                await Task.Delay(300, ct).ConfigureAwait(false);

                logScope.Log("Client.Operations.FinishGetOrganizationWideRelatedItemsInfo ({0})", taskId);
                result = m_wsgClient.Operations.FinishGetOrganizationWideRelatedItemsInfo(taskId);
            }

            // This catches a loop that ended through the IsCancellationRequested check. A result
            // that completed just as cancellation arrived is discarded and the call throws.
            ct.ThrowIfCancellationRequested();

            return result;
        }
    }
}
