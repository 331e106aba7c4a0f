using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Base exception for exceptions related to client token claims.
    /// </summary>
    public abstract class BaseClaimException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        protected BaseClaimException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        protected BaseClaimException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        protected BaseClaimException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }

    /// <summary>
    /// Exception thrown when a claim is invalid.
    /// </summary>
    public class InvalidClaimException : BaseClaimException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public InvalidClaimException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public InvalidClaimException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public InvalidClaimException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }

    /// <summary>
    /// Exception thrown when a claim is missing.
    /// </summary>
    public class MissingClaimException : BaseClaimException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public MissingClaimException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public MissingClaimException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public MissingClaimException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
