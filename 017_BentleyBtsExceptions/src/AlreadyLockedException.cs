using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when the you try to lock an object but that object is already locked.
    /// </summary>
    public class AlreadyLockedException : ConflictException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AlreadyLockedException(AlreadyLockedErrorType errorId, string message = null, Exception innerException = null, object obj = null)
            : base((uint)errorId, message, innerException, obj)
        {
        }
    }
}
