using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when the object you are creating already exists.
    /// </summary>
    public class AlreadyExistsException : ConflictException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AlreadyExistsException(string message = null, Exception innerException = null, object obj = null)
            : base(ErrorIdConstants.AlreadyExistsExceptionBase, message, innerException, obj)
        {
        }
    }
}
