using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when BTSAccessToken cannot be parsed.
    /// </summary>
    public class AccessTokenException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AccessTokenException(string message = "Invalid access token.", Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
        }
    }
}
