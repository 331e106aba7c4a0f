using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when issue fail to reached Distribution Service.
    /// </summary>
    public class IssueSendingException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public IssueSendingException()
            : this("Error on sending.", null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public IssueSendingException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public IssueSendingException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
