using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception with HTTP 403/Forbidden status code for guiding HTTP response message.
    /// </summary>
    public class ForbiddenException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ForbiddenException(string message = null, Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
            this.Add(ErrorIdConstants.ForbiddenExceptionBase);
        }
    }
}
