using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exceptions connected to a user and his behavior or forgotten credentials.
    /// </summary>
    public class UserException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public UserException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public UserException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public UserException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
