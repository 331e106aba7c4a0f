/*
 * Declares the exception SelectGroupBuilder.Select throws when asked to select ClassName,
 * SchemaName or a relationship collection property; its constructors only forward their arguments
 * to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace Bentley.REST.Yarc.Exceptions
{
    public class WsgSelectBuilderException : Exception
    {
        public WsgSelectBuilderException()
        {
        }

        public WsgSelectBuilderException(string message) : base(message)
        {
        }

        public WsgSelectBuilderException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected WsgSelectBuilderException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
