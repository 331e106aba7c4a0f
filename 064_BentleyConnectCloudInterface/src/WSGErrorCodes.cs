namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// Error codes of WSG operations.
    /// </summary>
    public class WSGErrorCodes
    {
        /// <summary>
        /// The operation succeeded.
        /// </summary>
        public static readonly int SUCCESS;
    }
}
