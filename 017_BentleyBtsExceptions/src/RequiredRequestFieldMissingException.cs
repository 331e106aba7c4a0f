using Bentley.Exceptions;
using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception representing scenario of missing required field while trying to make request.
    /// </summary>
    public class RequiredRequestFieldMissingException : InvalidInputException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public RequiredRequestFieldMissingException(string message = null, System.Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
            this.Add(ErrorIdConstants.RequiredRequestFieldMissingExceptionBase);
        }
    }
}
