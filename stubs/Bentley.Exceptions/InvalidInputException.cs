// Stand-in for Bentley.Exceptions.InvalidInputException of the maker's Bentley.Exceptions library (not served):
// the exception for input that a service refuses, with the constructor that Bentley.Bts.Exceptions calls.
using System;

namespace Bentley.Exceptions
{
    public class InvalidInputException : Exception
    {
        public InvalidInputException(string message = null, Exception innerException = null, object additionalData = null)
            : base(message, innerException)
        {
        }
    }
}
