using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when an operation fails.
    /// </summary>
    public class OperationFailedException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public OperationFailedException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public OperationFailedException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public OperationFailedException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
