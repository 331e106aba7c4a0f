using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when an unexpected error occurs.
    /// </summary>
    public class UnexpectedIssueException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public UnexpectedIssueException()
            : this("Unexpected error occurred.")
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public UnexpectedIssueException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public UnexpectedIssueException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
