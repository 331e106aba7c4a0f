namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System.IO;

    /// <summary>
    /// Writes a request body to and reads a response from a stream.
    /// </summary>
    public interface IRequestStreamer<TBody, TResp>
    {
        /// <summary>
        /// Writes the request body.
        /// </summary>
        void WriteBody(TBody body, Stream stream);

        /// <summary>
        /// Reads the response body.
        /// </summary>
        TResp ReadResponse(Stream stream);
    }
}
