using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception with HTTP 409/Conflict status code for guiding HTTP response message.
    /// </summary>
    public abstract class ConflictException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        protected ConflictException(uint errorId, string message = null, Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
            this.Add(errorId);
        }
    }
}
