using System;

namespace WSGSharp
{
    /// <summary>
    /// A token issued by IMS.
    /// </summary>
    public interface IAuthenticationToken
    {
        /// <summary>
        /// The serialized token, base64 encoded.
        /// </summary>
        string Base64 { get; }

        /// <summary>
        /// The moment after which the token is no longer valid.
        /// </summary>
        DateTime ValidTo { get; }
    }
}
