using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when data was updated since the caller read them.
    /// </summary>
    public class DataChangedException : ConflictException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public DataChangedException(DataChangedErrorType errorId, string message = null, Exception innerException = null, object obj = null)
            : base((uint)errorId, message, innerException, obj)
        {
        }
    }
}
