/*
 * Declares the exception TypeRegistry throws when an entity type being registered has no WsgSchema
 * attribute; its constructors only forward their arguments to the matching Exception constructors.
 */
using System;
using System.Runtime.Serialization;

namespace Bentley.REST.Yarc.Exceptions
{
    public class WsgSchemaNotDefinedException : Exception
    {
        public WsgSchemaNotDefinedException()
        {
        }

        public WsgSchemaNotDefinedException(string message) : base(message)
        {
        }

        public WsgSchemaNotDefinedException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected WsgSchemaNotDefinedException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
