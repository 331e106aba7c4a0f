using Azure.Core;
using Azure;
using Azure.Storage;
using Azure.Storage.Blobs;
using Azure.Storage.Blobs.Models;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Common.Logging;
using Bentley.Deliverables.Gateway.Properties;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using ProjectWise;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Gateway.Helpers
{
    internal static class FileUploader
    {
        /// <summary>
        /// Gets a guid of the uploaded document or throws an exception.
        /// </summary>
        /// <param name="logScope">An instance of the ILogContext to log diagnostic messages</param>
        /// <param name="server">The EB server with TransmittalLibrary capability</param>
        /// <param name="repositoryId">The repository id to upload the document to</param>
        /// <param name="ds">The ProjectWise datasource from PWConnectionCache instance to read the document from</param>
        /// <param name="pwDocumentGuid">The ProjectWise Guid of the PW Document to download for upload</param>
        /// <param name="maxRamAllowed">A constant value is calculated by the application to control how much RAM is used to upload this document</param>
        /// <param name="progress">An instance of the IFileProgress to track download progress for client UI</param>
        /// <param name="tempPath">The temporary folder to download the PW Document to - Can be an empty string in which case a new temporary directory will be created to be used</param>
        /// <returns>A Guid of the uploaded EB Document</returns>
        /// <exception cref="ForDisplayException">Thrown for various errors, including ProjectWise, EB and file IO errors.</exception>
        public static Guid UploadAttachment(ILogContext logScope, ITransmittalLibrary server, string repositoryId, Datasource ds, Guid pwDocumentGuid, int maxRamAllowed, IFileProgress progress, ref string tempPath)
        {
            if (string.IsNullOrEmpty(tempPath))
            {
                tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                Directory.CreateDirectory(tempPath);
            }
            string tempPathToDeleteAfterTask = tempPath;
            return UploadAttachmentAsync(logScope, server, repositoryId, ds, pwDocumentGuid, tempPathToDeleteAfterTask, maxRamAllowed, progress).ConfigureAwait(false).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Gets a guid of the uploaded document or throws an exception.
        /// </summary>
        /// <param name="logScope">An instance of the ILogContext to log diagnostic messages</param>
        /// <param name="server">The EB server with TransmittalLibrary capability</param>
        /// <param name="repositoryId">The repository id to upload the document to</param>
        /// <param name="ds">The ProjectWise datasource from PWConnectionCache instance to read the document from</param>
        /// <param name="pwDocumentGuid">The ProjectWise Guid of the PW Document to download for upload</param>
        /// <param name="tempPath">The temporary folder to download the PW Document to - Must not be empty</param>
        /// <param name="maxRamAllowed">A constant value is calculated by the application to control how much RAM is used to upload this document</param>
        /// <param name="progress">An instance of the IFileProgress to track download progress for client UI</param>
        /// <returns>A Guid of the uploaded EB Document</returns>
        /// <exception cref="ForDisplayException">Thrown for various errors, including ProjectWise, EB and file IO errors.</exception>
        public static async Task<Guid> UploadAttachmentAsync(ILogContext logScope, ITransmittalLibrary server, string repositoryId, Datasource ds, Guid pwDocumentGuid, string tempPath, int maxRamAllowed, IFileProgress progress)
        {
            var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<IFileProgress>>();
            using (var loggerScopeDisposable = logger.BeginScope(nameof(UploadAttachmentAsync)))
            {
                DocumentId docId = new DocumentId(pwDocumentGuid);

                var downloadTask = Task.Run(() =>
                {
                    try
                    {
                        logScope.Log($"Downloading file {docId.PersistentId} from ProjectWise server into {tempPath}");
                        string tempFile = ds.Documents.Download(docId, Documents.FetchFlags.View, tempPath); //may throw          
                        logScope.Log($"Downloaded  file {docId.PersistentId} from ProjectWise server into {tempFile}");

                        return tempFile;
                    }
                    catch (PwException pex)
                    {
                        logger.LogWarning(pex, "ProjectWise error id - {ErrorId}", pex.ErrorId);
                        if (pex.ErrorId == ErrorCode.DMS_ERR_ACCESS_DENIED)
                        {
                            throw new ForDisplayException(Resources.ErrorFailedToExportFiles_NoAccess, pex.Message, pex);
                        }

                        throw new ForDisplayException(Resources.ErrorFailedToExportFiles, pex.Message, pex);
                    }
                    catch (Exception ex)
                    {
                        logger.LogError(ex, "Error while trying to GiveOut documents");
                        throw new ForDisplayException(Resources.SaveResponsesDownloadDocumentsError, ex);
                    }
                }).ConfigureAwait(false);

                var docInfoTask = Task.Run(() =>
                {
                    try
                    {
                        logScope.Log($"Selecting document {docId.PersistentId} properties");
                        return ds.Documents.Select(docId);
                    }
                    catch (Exception ex)
                    {
                        logger.LogError(ex, "Error while trying to select document {PersistentId}", docId.PersistentId);
                        throw new ForDisplayException(Resources.SaveResponsesSelectDocumentsError, ex);
                    }
                }).ConfigureAwait(false);

                return await UploadFileAsync(logScope, server, repositoryId, (await docInfoTask).FileName, await downloadTask, maxRamAllowed, progress, CancellationToken.None).ConfigureAwait(false);
            }
        }

        /// <summary>
        ///     Uploads a local file to an EB Document, then checks in.
        /// </summary>
        /// <param name="logScope"></param>
        /// <param name="server"></param>
        /// <param name="repositoryId">The repository id to upload the document to</param>
        /// <param name="fileName">Original filename</param>
        /// <param name="path">The path to the local file on disk (or, in case of PW docs, the temp dir where it was downloaded)</param>
        /// <param name="maxRamAllowed">The maximum amount of RAM that will be allowed in this function</param>
        /// <param name="progress"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        /// <exception cref="ForDisplayException">Thrown for various errors, including EB and file IO errors.</exception>
        public static async Task<Guid> UploadFileAsync(ILogContext logScope, ITransmittalLibrary server, string repositoryId, string fileName, string path, int maxRamAllowed, IFileProgress progress, CancellationToken token)
        {
            string uploadUri;
            Guid uploadId;
            logScope.Log("Client.Uploads.StartUpload({0}, {1})", repositoryId, fileName);
            uploadId = server.Uploads.StartUpload(repositoryId, fileName, out uploadUri);
            
            using (var fileStream = File.OpenRead(path))
            {
                long fileSize = fileStream.Length;

                int threadCount = Environment.ProcessorCount;
                threadCount = Math.Min(threadCount, 4); // Azure does not support more than 8 throttle less if memory is not sufficient
                int blobChunkSize = (int)Math.Min(fileSize / threadCount, 50 * 1024 * 1024); // no more than 50MB chunk size
                blobChunkSize = Math.Max(blobChunkSize, 512 * 1024); // no less than 512kb chunk size
                int expectedUsedRAM = blobChunkSize * threadCount;

                if (expectedUsedRAM > maxRamAllowed)
                {
                    // —if you don’t have enough memory, then:
                    // threads = max(2, floor(threads / (ceil (threadsChunkSize / memoryBuffer))))
                    // chunckSize = floor(memoryBuffer / threads)
                    double ramOvershootFactor = Math.Ceiling(expectedUsedRAM / (double)maxRamAllowed);

                    // refit assuming minimumSizeChunk is 0.5MB
                    if (threadCount / ramOvershootFactor >= 2)
                    {
                        threadCount = (int)Math.Floor(threadCount / ramOvershootFactor);
                    }
                    else
                    {  // The CPU has very low amount of cores
                        threadCount = 2; // The solution is optimized for dual core CPUs
                        blobChunkSize = (int)Math.Floor((decimal)maxRamAllowed / threadCount);
                    }
                }

                expectedUsedRAM = blobChunkSize * threadCount;

                var blob = new BlobClient(new Uri(uploadUri), ExponentialRetryOptions());
                logScope.Log($"Azure.Storage.UploadFromStreamAsync ({uploadId}), Parameters - threadCount: {threadCount}, blobChunkSize: {blobChunkSize} - expected to use {expectedUsedRAM} RAM");

                var transferOptions = new StorageTransferOptions() { MaximumConcurrency = threadCount, MaximumTransferLength = blobChunkSize };

                OutputProgress localProgress = new OutputProgress(logScope, progress, path, fileName, fileSize);
                await blob.UploadAsync(fileStream, conditions: new BlobRequestConditions(), progressHandler: localProgress, transferOptions: transferOptions, cancellationToken: token).ConfigureAwait(false);
                localProgress.Complete();
            }

            logScope.Log("Client.Uploads.CommitUpload ({0}, {1})", repositoryId, uploadId);
            return server.Uploads.CommitUpload(repositoryId, uploadId);
        }

        private static BlobClientOptions ExponentialRetryOptions()
        {
            BlobClientOptions clientOptions = new BlobClientOptions(BlobClientOptions.ServiceVersion.V2019_07_07);
            clientOptions.Retry.Mode = RetryMode.Exponential;
            clientOptions.Retry.MaxRetries = 5;
            clientOptions.Retry.MaxDelay = TimeSpan.FromSeconds(10);
            return clientOptions;
        }
    }

    class OutputProgress : IProgress<long>
    {
        private ILogContext LogScope { get; }
        private IFileProgress Progress { get; }

        private long FileSize { get; }
        private string FileName { get; }
        private string FileKey { get; }

        private DateTime StartedOn { get; } = DateTime.Now;
        private DateTime LastOutputOn { get; set; } = DateTime.MinValue;

        internal OutputProgress(ILogContext logScope, IFileProgress progress, string fileKey, string fileName, long fileSize)
        {
            this.Progress = progress;
            this.FileKey = fileKey;
            this.FileSize = fileSize;
            this.FileName = fileName;
            LogScope = logScope;
            this.Progress?.Report(new ProgressState(FileKey, 0));
        }

        public void Report(long bytesTransferred)
        {
            this.Progress?.Report(new ProgressState(FileKey, bytesTransferred));

            long progress = FileSize == 0 ? 0 : 100 * bytesTransferred / FileSize;

            DateTime now = DateTime.Now;
            if (now - LastOutputOn < TimeSpan.FromSeconds(1)) // output at most every second
            {
                return;
            }

            LastOutputOn = now;

            LogScope.LogInvariant($"{FileName} progress: {progress} % ({bytesTransferred}/{FileSize} bytes)");
        }

        public void Complete()
        {
            TimeSpan elapsedTime = DateTime.Now - StartedOn;
            double secondsTaken = elapsedTime.TotalSeconds;
            double kbps = (8 * FileSize) / elapsedTime.TotalSeconds;

            LogScope.LogInvariant($"{FileName} finished: 100 % ({FileSize} bytes in {secondsTaken:0.000} s, {kbps / 1024} kbps)");
            this.Progress?.Report(new ProgressState(FileKey, FileSize));
        }
    }
}
