using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when the workflow/step is already completed.
    /// </summary>
    public class AlreadyCompletedException : ConflictException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AlreadyCompletedException(AlreadyCompletedErrorType errorId, string message = null, Exception innerException = null, object obj = null)
            : base((uint)errorId, message, innerException, obj)
        {
        }
    }
}
