/*
 * Declares a general exception type for repository errors; each of its four constructors only
 * forwards its arguments to the matching Exception constructor, the protected one supporting
 * serialization.
 */
using System;
using System.Runtime.Serialization;

namespace Bentley.REST.Yarc.Exceptions
{
    public class RepositoryException : Exception
    {
        public RepositoryException()
        {
        }

        public RepositoryException(string message) : base(message)
        {
        }

        public RepositoryException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected RepositoryException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
