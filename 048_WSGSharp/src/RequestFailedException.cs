/*
 * Exception for a failed request, carrying a message and, optionally, the exception that caused
 * it.
 */
using System;

namespace WSGSharp
{
    public class RequestFailedException : Exception
    {
        public RequestFailedException(string message) : base(message)
        {
        }

        public RequestFailedException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
