using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal static class FileUploader
    {
        public static Guid UploadAttachment(ILogContext logScope, Repository wsgClient, string repositoryId, Datasource ds, Guid pwDocumentGuid, int maxRamAllowed, ref string tempPath)
        {
            if (string.IsNullOrEmpty(tempPath))
            {
                tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                Directory.CreateDirectory(tempPath);
            }

            var finalTempPath = tempPath;

            return Task.Run(() => UploadAttachmentAsync(logScope, wsgClient, repositoryId, ds, pwDocumentGuid, finalTempPath, maxRamAllowed)).Result;
        }

        public static async Task<Guid> UploadAttachmentAsync(ILogContext logScope, Repository wsgClient, string repositoryId, Datasource ds, Guid pwDocumentGuid, string tempPath, int maxRamAllowed)
        {
            var pwd = new DocumentId(pwDocumentGuid);
            var path = DocumentExtension.Download(ds.Documents, pwd, Documents.FetchFlags.TransmittalAttachment, tempPath);
            var pwDoc = ds.Documents.Select(pwd);

            return await UploadFileAsync(logScope, wsgClient, repositoryId, pwDoc.FileName, path, maxRamAllowed, CancellationToken.None);
        }

        //This method avoids the need of having the whole file in RAM, it also uses multiple threads to split the workload and boost up performance.
        //This adaptability of the ThreadCount and ChunkSize allows the method to use at maximum the specified ram available without the user having to
        //fill in the actual physical file.
        public static Task<Guid> UploadFile(ILogContext logScope, Repository wsgClient, string repositoryId, string fileName, string path, int maxRamAllowed, CancellationToken token)
        {
            return Task.Run(() => UploadFileAsync(logScope, wsgClient, repositoryId, fileName, path, maxRamAllowed, token));
        }
        public static async Task<Guid> UploadFileAsync(ILogContext logScope, Repository wsgClient, string repositoryId, string fileName, string path, int maxRamAllowed, CancellationToken token)
        {
            logScope.Log("Client.Uploads.StartUpload({0}, {1})", repositoryId, fileName);

            var uploadId = wsgClient.Uploads.StartUpload(repositoryId, fileName, out string actualUploadLink);

            using (var stream = File.OpenRead(path))
            {
                var size = stream.Length;

                var threadCount = Environment.ProcessorCount;
                threadCount = Math.Min(threadCount, 4);//max thread count 4

                var chunkSize = (int)Math.Min((size / threadCount), 52428800); //how much a thread will read from the file must not be too small (min 512kB) neither too big (max 50MB)
                chunkSize = Math.Max(chunkSize, 524288);
                var ramUsed = chunkSize * threadCount;

                if (ramUsed > maxRamAllowed)//if ramRequired is bigger than ramAllowed some adjustments needs to be done
                {
                    var ratio = Math.Ceiling(ramUsed / (double)maxRamAllowed);//to know how much will the chunk size need to be reduced to acquire a ramRequired as close as possible to ramAllowed

                    if (threadCount / ratio >= 2)//will i be able to use minimum 2 threads if i apply the ratio and reduce the threadCount ?
                    {
                        threadCount = (int)Math.Floor(threadCount / ratio);
                    }
                    else//if not then it is impossible to use less than 2 threads
                    {
                        threadCount = 2;
                        chunkSize = (int)Math.Floor(maxRamAllowed / (decimal)threadCount);
                    }
                }
                ramUsed = chunkSize * threadCount;

                var blob = new CloudBlockBlob(new Uri(actualUploadLink));
                blob.Properties.ContentType = "binary";

                logScope.Log("Azure.Storage.UploadFromStreamAsync ({0}), Parameters - threadCount: {1}, blobChunkSize: {2} - expected to use {3} RAM", uploadId, threadCount, chunkSize, ramUsed);
                blob.StreamWriteSizeInBytes = chunkSize;
                var blobRequestOptions =  new BlobRequestOptions()
                {
                    MaximumExecutionTime = TimeSpan.FromHours(2), /* How long we are allowed to wait for one piece of the file (Upload phase) */
                    ParallelOperationThreadCount = threadCount
                };
                await blob.UploadFromStreamAsync(stream, null, blobRequestOptions, null, token).ConfigureAwait(false);
            }

            logScope.Log("Client.Uploads.CommitUpload ({0}, {1})", repositoryId, uploadId);
            return wsgClient.Uploads.CommitUpload(repositoryId, uploadId);
        }
    }
}
