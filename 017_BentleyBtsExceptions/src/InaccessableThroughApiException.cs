using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when a resource cannot be accessed through the API.
    /// </summary>
    public class InaccessableThroughApiException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public InaccessableThroughApiException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public InaccessableThroughApiException(string message, object obj = null)
            : base(message, obj)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public InaccessableThroughApiException(string message, Exception innerException, object obj = null)
            : base(message, innerException, obj)
        {
        }
    }
}
