namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;

    /// <summary>
    /// Identifies an upload transaction and its target blob.
    /// </summary>
    public class BlobUploadTransaction
    {
        internal BlobUploadTransaction(string id, Uri blobUri)
        {
            BlobUri = blobUri;
            Id = id;
        }

        /// <summary>
        /// Transaction id.
        /// </summary>
        public string Id { get; private set; }

        /// <summary>
        /// Address of the target blob.
        /// </summary>
        public Uri BlobUri { get; private set; }
    }
}
