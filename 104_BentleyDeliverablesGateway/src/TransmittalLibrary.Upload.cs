/*
 * Uploads a list of exported ProjectWise documents page by page and gathers, for each success, the
 * pair of package item id and new file id. A page is filled by counting files up to a per-page
 * limit while summing whole-megabyte sizes against a memory budget. Its files are then uploaded
 * through a one-slot semaphore, so one upload runs at a time. Each upload's continuation deletes
 * the local file, frees the slot, and either records the mapping or cancels the shared token
 * source. After each page the method awaits all continuations and rethrows the first display
 * exception, or a cancellation, before taking the next page.
 */
using static BTSTypes.Operations;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Gateway.RefHealing;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        // Files whose size is summed up before one batch of uploads.
        private const int PageSize = 20;

        // Uploads one exported document as a new file of the package's repository; gives back the file's id.
        private Task<Guid> CreateDocumentAndUploadFile(ProjectWiseFileExport.Result document, ILogContext logScope, string bentleyConnectKey, int retryCounter)
        {
            // retryCounter is only logged. The upload passes just the file name as the target name
            // and the full path for reading. It also passes CancellationToken.None, so cancelling
            // the batch cannot interrupt an upload already running.
            logScope.Log("CreateDocumentAndUploadFile ({0}), retry {1}", document.Path, retryCounter);
            return Helpers.FileUploader.UploadFileAsync(logScope, this, bentleyConnectKey, Path.GetFileName(document.Path), document.Path, 104857600, null, CancellationToken.None);
        }

        /// <summary>
        /// Returns one mapping per successfully uploaded document, pairing its PackageItemId with
        /// the new file id. An empty documentList skips the loop and returns an empty list. Any
        /// failure ends the whole run with an exception, and the mappings gathered so far are not
        /// returned.
        /// </summary>
        internal async Task<List<ExternalFileMapping>> InitiateUploadAndUpdateTransmittalPackageAsync(ILogContext logScope,
                                                                                                    string bentleyConnectKey,
                                                                                                    int maxRamUsageForAllThreads,
                                                                                                    int? threadCountForFiles,
                                                                                                    int retryCounter,
                                                                                                    List<ProjectWiseFileExport.Result> documentList,
                                                                                                    CancellationToken parentToken,
                                                                                                    IFileProgress progress)
        {           
            // Written from upload continuations and read after each page. It holds the first
            // ForDisplayException seen, so that exception can be rethrown instead of a plain
            // cancellation.
            ForDisplayException userFriendlyException = null;
            List<Task> tasks = null;
            // Linked to parentToken, so an outside cancel reaches it, while a failed upload
            // cancels only this source and not the caller's token.
            using (var localTokenSource = CancellationTokenSource.CreateLinkedTokenSource(parentToken))
            {
                var packageItemIdToNewFileIds = new List<ExternalFileMapping>();
                // With one slot, each upload starts only after the previous one's continuation
                // releases it, so uploads run one after another. threadCountForFiles sets the page
                // length, not the parallelism.
                var semaphore = new SemaphoreSlim(1, 1);
                int totalUploadFilesCount = documentList.Count;
                // offset is advanced at the end of each page by the number of files taken, not in
                // the loop header.
                for (int offset = 0; offset < totalUploadFilesCount;)
                {
                    parentToken.ThrowIfCancellationRequested();
                    // each file might have different file size (100mb, 2kb, etc.), so have to limit number of files that are being process at a time so that we won't take too much memory, or take too long to collect data for upload.

                    int totalOnGoingFileSizeInMb = 0;
                    // The budget is in whole megabytes by integer division; for example, 524288000
                    // bytes gives 500. With no thread count configured, a budget of 0 becomes
                    // Int32.MaxValue. With a thread count configured, a budget of 0 stays 0.
                    int maximumAllowedFileSizeInMB = maxRamUsageForAllThreads / 1048576;
                    int numberOfFilePerRun = threadCountForFiles == null || threadCountForFiles == 0 ? PageSize : threadCountForFiles.Value;
                    if (threadCountForFiles == null || threadCountForFiles == 0)//we have not configured, go to default
                    {
                        if (maxRamUsageForAllThreads == 0)//we have not configured this either, do not limit the file size
                        {
                            maximumAllowedFileSizeInMB = Int32.MaxValue;
                        }
                        // Default paging: 45 documents give pages of 20, 20 and 5. The inner loop
                        // condition bounds the last page as well.
                        if (totalUploadFilesCount - offset < PageSize)
                        {
                            numberOfFilePerRun = totalUploadFilesCount - offset;
                        }
                    }
                    //if both are configured, threadCountForFiles would be used first.
                    logScope.Log("shared file storage threaded file would be uploaded at {0} on each page, max file size per page is {1} MB", numberOfFilePerRun, maximumAllowedFileSizeInMB, numberOfFilePerRun);
                    logScope.Log("calculating file size {" + offset + "} to {" + (offset + PageSize) + "} out of {" + totalUploadFilesCount + "}");
                    var documentAndSizeList = new List<Tuple<ProjectWiseFileExport.Result, Int64>>();

                    int s = 0;
                    // 1. calculating file size total, and exclude files that are too big
                    for (; s < numberOfFilePerRun && (offset + s) < totalUploadFilesCount; ++s)
                    {
                        ProjectWiseFileExport.Result currentDocument = documentList[offset + s];
                        var fileAttribute = new FileInfo(currentDocument.Path);
                        try
                        {
                            // Sizes round down to whole megabytes, so a 1,500,000-byte file counts
                            // as 1 and anything under 1048576 bytes counts as 0.
                            var fileSizeInMB = fileAttribute.Length / 1048576;
                            // A file larger than the whole budget is still added and counted
                            // below. The running total then exceeds the budget, so the next file
                            // breaks the page and an oversized file always ends its page. The
                            // first file of a page never reaches the break, because it either fits
                            // or takes this branch; each page therefore takes at least one file
                            // and offset always advances.
                            if (fileSizeInMB > maximumAllowedFileSizeInMB)//sigel file is more than specified max memory size
                            {
                                logScope.Log("File size {" + fileSizeInMB + "} is over the max allowed file size limit{" + maximumAllowedFileSizeInMB + "}, upload this file alone", this.GetType());
                            }
                            else if (fileSizeInMB + totalOnGoingFileSizeInMb > maximumAllowedFileSizeInMB)
                            {
                                // break leaves s at this file's index, so offset += s makes it the
                                // first file of the next page.
                                logScope.Log("File size {" + fileSizeInMB + "} is bigger than the reast size {" + (maximumAllowedFileSizeInMB - totalOnGoingFileSizeInMb) + "} in this thread. {" + fileAttribute.FullName + "} will be uploaded in the next thread", this.GetType());
                                //let this guy goes through next run
                                break;
                            }
                            totalOnGoingFileSizeInMb += (int)fileSizeInMB;
                            documentAndSizeList.Add(new Tuple<ProjectWiseFileExport.Result, Int64>(currentDocument, fileAttribute.Length / 1048576));
                        }
                        catch (Exception ex)
                        {
                            logScope.Log("Calculating file size encountered error" + ex.ToString(), GetType());
                            documentAndSizeList.Add(new Tuple<ProjectWiseFileExport.Result, Int64>(currentDocument, 0));
                        }
                    }
                    logScope.Log("{" + (documentAndSizeList.Count + offset) + "} files size has been calculated with a total size {" + totalOnGoingFileSizeInMb + " MB}, {" + (totalUploadFilesCount - s - offset) + "} is left");
                    offset += s;

                    // 2. uploading in batches.
                    var tokenSource = CancellationTokenSource.CreateLinkedTokenSource(localTokenSource.Token);
                    // A fresh source is created for each page and linked to localTokenSource, so a
                    // cancel caused by a failed upload is visible through this token.
                    var token = tokenSource.Token;
                    tasks = new List<Task>(documentAndSizeList.Count);
                    foreach (var documentAndSize in documentAndSizeList)
                    {
                        var document = documentAndSize.Item1;
                        // Waits until the previous upload's continuation has released the slot
                        // before starting the next upload.
                        await semaphore.WaitAsync().ConfigureAwait(false);

                        // Stops starting uploads on this page once a failure or an outside cancel
                        // has set the token, by throwing OperationCanceledException.
                        if (token.IsCancellationRequested)
                        {
                            token.ThrowIfCancellationRequested();
                        }

                        // The continuation runs whether the upload succeeded or failed.
                        tasks.Add(CreateDocumentAndUploadFile(document, logScope, bentleyConnectKey, retryCounter)
                            .ContinueWith(t =>
                            {
                                try
                                {
                                    logScope.Log("Deleting uploaded file: {0}", document.Path);
                                    // The exported local copy is deleted in both cases; a failed
                                    // delete is only logged.
                                    File.Delete(document.Path);
                                }
                                catch (System.SystemException ex)
                                {
                                    logScope.Log("Delete failed {0}, file path: {1}", ex, document.Path);
                                }

                                // The slot is released before the outcome is inspected, so the
                                // next upload can begin while this continuation finishes.
                                semaphore.Release();
                                if (t.Exception != null)
                                {
                                    logScope.Log("File upload has failed. {0}, Cancelling ongoing uploads...", t.Exception);
                                    // Only the first inner exception is looked at. It becomes the
                                    // display exception if it is a ForDisplayException; otherwise
                                    // the result is null.
                                    var forDisplayException = t.Exception.InnerExceptions
                                        .Select(x => x as ForDisplayException)
                                        .FirstOrDefault();

                                    // The earliest display exception wins and later ones are
                                    // dropped.
                                    if (forDisplayException != null && userFriendlyException == null)
                                    {
                                        userFriendlyException = forDisplayException;
                                    }
                                    // Cancelling the local source marks the page token, which
                                    // stops further starts on this page and makes the check after
                                    // the page throw.
                                    localTokenSource.Cancel();
                                }
                                else
                                {
                                    var externalFileMapping = new ExternalFileMapping
                                    {
                                        FileId = t.Result,
                                        PackageItemId = document.PackageItemId
                                    };
                                    // Continuations may run on other threads, so the shared list
                                    // is locked.
                                    lock (packageItemIdToNewFileIds)
                                    {
                                        packageItemIdToNewFileIds.Add(externalFileMapping);
                                    }
                                }
                            }));
                    }

                    // Waits for the continuations rather than the uploads. The continuations catch
                    // a faulted upload themselves, so this await does not throw for it.
                    await Task.WhenAll(tasks)
                        .ConfigureAwait(false);

                    // A ForDisplayException is rethrown in preference to the generic cancellation
                    // below.
                    if (userFriendlyException != null)
                    {
                        throw userFriendlyException;
                    }
                    // Throws OperationCanceledException if an upload failed without a display
                    // exception, or if parentToken was cancelled during the page.
                    localTokenSource.Token.ThrowIfCancellationRequested();

                } // for loop for pages
                return packageItemIdToNewFileIds;
            }
        }
    }
}
