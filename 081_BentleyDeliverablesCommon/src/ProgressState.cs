namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Indicates that bytes have been sent to the server.
    /// </summary>
    public class ProgressState
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProgressState"/> class.
        /// </summary>
        ///
        /// <param name="fileKey">   Unique fileKey to identify the file.</param>
        /// <param name="bytesTransferred">   The bytes that were transferred.</param>
        public ProgressState(string fileKey, long bytesTransferred)
        {
            FileKey = fileKey;
            TransferredBytes = bytesTransferred;
        }

        /// <summary>
        /// Gets a unique string used to identify the file.
        /// </summary>
        /// <value>
        /// The string used to identify the file.
        /// </value>
        public string FileKey { get; }

        /// <summary>
        /// Gets the bytes transferred by PW.
        /// </summary>
        /// <value>
        /// The transferred bytes.
        /// </value>
        public long TransferredBytes { get; }
    }
}
