using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when the responsible workflow step has already been started.
    /// </summary>
    public class AlreadyStartedException : ConflictException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AlreadyStartedException(AlreadyStartedErrorType errorId, string message = null, Exception innerException = null, object obj = null)
            : base((uint)errorId, message, innerException, obj)
        {
        }
    }
}
