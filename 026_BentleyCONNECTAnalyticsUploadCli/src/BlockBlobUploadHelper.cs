namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.IO;
    using System.Reflection;
    using Microsoft.WindowsAzure.Storage;
    using Microsoft.WindowsAzure.Storage.Blob;
    using Newtonsoft.Json;

    /// <summary>
    /// Uploads files and contents to block blobs.
    /// </summary>
    public class BlockBlobUploadHelper
    {
        /// <summary>
        /// Uploads a file to the given blob.
        /// </summary>
        public static void UploadFile(Uri blobUrl, string filePath)
        {
            LoggingExtensions.GetLogger<BlockBlobUploadHelper>(null, MethodBase.GetCurrentMethod()).info("Uploading file {0}", filePath);
            CloudBlockBlob blob = new CloudBlockBlob(blobUrl);
            blob.UploadFromFile(filePath, (AccessCondition)null, (BlobRequestOptions)null, (OperationContext)null);
        }

        /// <summary>
        /// Uploads raw contents of the given type to the given blob.
        /// </summary>
        public static void UploadContent(Uri blobUrl, byte[] content, string contentType)
        {
            LoggingExtensions.GetLogger<BlockBlobUploadHelper>(null, MethodBase.GetCurrentMethod()).info("Uploading contents ({0} bytes) of type {1}", content.Length, contentType);
            CloudBlockBlob blob = new CloudBlockBlob(blobUrl);
            MemoryStream stream = new MemoryStream(content);
            blob.Properties.ContentType = contentType;
            blob.UploadFromStream(stream, (AccessCondition)null, (BlobRequestOptions)null, (OperationContext)null);
        }

        /// <summary>
        /// Uploads a container serialized as JSON to the given blob.
        /// </summary>
        public static void UploadContent(Uri blobUrl, IUploadContainer container)
        {
            string json = JsonConvert.SerializeObject(container, Formatting.Indented);
            using (MemoryStream stream = new MemoryStream())
            {
                TextWriter writer = new StreamWriter(stream);
                writer.Write(json);
                writer.Flush();
                stream.Flush();
                byte[] content = stream.ToArray();
                UploadContent(blobUrl, content, "text/json");
            }
        }
    }
}
