using System;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.Storage.Blob;

namespace BTSTypes
{
    public partial class Operations
    {
        /// <summary>
        /// Copies the file of a cover letter template into the blob of an upload transaction.
        /// </summary>
        private static async Task CopyCoverLetterTemplateFileAsync(ProjectCoverLetterTemplate source, UploadStartOut upload)
        {
            using (var http = new HttpClient())
            using (var content = await http.GetStreamAsync(source.File.Url).ConfigureAwait(false))
            {
                await new CloudBlockBlob(new Uri(upload.UploadUri)).UploadFromStreamAsync(content).ConfigureAwait(false);
            }
        }
    }
}
