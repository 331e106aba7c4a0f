using System;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// Cloud Storage Operation Event Args.
    /// </summary>
    public class CloudStorageOperationEventArgs : EventArgs
    {
        /// <summary>
        /// JSON can be passed as string.
        /// </summary>
        public string Data { get; set; }
    }
}
