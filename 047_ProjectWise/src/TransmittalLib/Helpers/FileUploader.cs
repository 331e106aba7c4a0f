/*
 * Moves a ProjectWise document's file into a repository upload. UploadAttachment downloads the
 * file into a temp folder and passes its path, with the document's name, to UploadFile. UploadFile
 * starts an upload to get a blob URL, streams the file to that blob, then commits the upload and
 * returns the commit's Guid. The temp folder is passed by ref, so a caller can reuse one folder
 * across several attachments.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes;
using Microsoft.WindowsAzure.Storage.Blob;
using ProjectWise;

namespace TransmittalLib.Helpers
{
    internal static class FileUploader
    {
        public static Guid UploadAttachment(Repository WsgClient,
            string repositoryId,
            Datasource ds,
            Guid pwDocumentGuid,
            ref string tempPath)
        {
            var documentId = new ProjectWise.DocumentId(pwDocumentGuid);

            // A new uniquely named folder under the system temp path is made only when the caller
            // passes null or empty; because tempPath is ref, the caller gets that folder back for
            // later calls.
            if (string.IsNullOrEmpty(tempPath))
            {
                tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

                Directory.CreateDirectory(tempPath);
            }

            var downloadedPath = ds.Documents.Download(documentId,
                ProjectWise.Documents.FetchFlags.FetchFileGuid,
                tempPath);

            var docInfo = ds.Documents.Select(documentId);

            // Result blocks on the asynchronous upload so this method stays synchronous; the
            // upload takes the document's Name from Select, not the downloaded file's name.
            return UploadFile(WsgClient,
                repositoryId,
                docInfo.Name,
                downloadedPath).Result;
        }

        public static async Task<Guid> UploadFile(Repository WsgClient,
          string repositoryId,
          string fileName,
          string path,
          CancellationToken? token = null)
        {
            string azureUrl = null;
            // StartUpload fills azureUrl through the ref argument, and the blob below is built
            // from it, so the upload must be started before any bytes are sent.
            var uploadId = WsgClient.Uploads.StartUpload(repositoryId,
                fileName,
                ref azureUrl,
                null);

            using (var file = System.IO.File.OpenRead(path))
            {
                var blob = new CloudBlockBlob(new Uri(azureUrl))
                {
                    Properties = { ContentType = "binary" }
                };

                await blob.UploadFromStreamAsync(file, token ?? CancellationToken.None)
                    .ConfigureAwait(false);
            }

            // The commit runs only after the stream upload has finished.
            return WsgClient.Uploads.CommitUpload(repositoryId, uploadId, null);
        }
    }
}
