using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when a filter sent in a request is not supported or the context does not support filtering of a certain type.
    /// </summary>
    public class DbFilterNotSupportedException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public DbFilterNotSupportedException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public DbFilterNotSupportedException(string message = null, Exception innerException = null)
            : base(message, innerException)
        {
        }
    }
}
