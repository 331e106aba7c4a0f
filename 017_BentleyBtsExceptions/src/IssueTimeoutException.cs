using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when issue exceed maximum time.
    /// </summary>
    public class IssueTimeoutException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public IssueTimeoutException()
            : this("Issue timeout.", null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public IssueTimeoutException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public IssueTimeoutException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
