namespace Bentley.CONNECT.Analytics.UploadPluginCommon
    {
    /// <summary>
    /// Interface for a factory of payload upload sinks.
    /// </summary>
    public interface IPayloadSinkFactory
        {
        /// <summary>
        /// Create an upload sink.
        /// </summary>
        IPayloadSink CreateSink(int productId);
        }
    }
