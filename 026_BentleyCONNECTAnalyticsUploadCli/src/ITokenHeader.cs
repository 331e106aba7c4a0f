namespace Bentley.CONNECT.Analytics.UploadClient
{
    /// <summary>
    /// A security token in the form of an HTTP header.
    /// </summary>
    public interface ITokenHeader
    {
        /// <summary>
        /// Identifies the token.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Name of the HTTP header.
        /// </summary>
        string HeaderName { get; }

        /// <summary>
        /// Value of the HTTP header.
        /// </summary>
        string HeaderValue { get; }

        /// <summary>
        /// Token that renews this one, where there is one.
        /// </summary>
        string RefreshToken { get; }
    }
}
