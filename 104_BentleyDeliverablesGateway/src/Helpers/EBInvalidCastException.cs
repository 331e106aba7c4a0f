/*
 * An InvalidCastException subtype whose className constructor builds a fixed message naming the
 * target type of a failed cast.
 */
using System;
using System.Runtime.Serialization;

namespace Bentley.Deliverables.Gateway.Helpers
{
    [Serializable]
    public class EBInvalidCastException : InvalidCastException
    {
        public EBInvalidCastException() : base()
        {
        }

        /// <summary>
        /// className fills the {0} slot, e.g. "Foo" gives "...to Foo type."
        /// </summary>
        public EBInvalidCastException(string className) : base(String.Format("Specified cast is not valid. Cannot cast from object type to {0} type.", className))
        {
        }

        public EBInvalidCastException(String message, Exception innerException) : base(message, innerException)
        {
        }

        /// <summary>
        /// Needed for [Serializable] exceptions to deserialize.
        /// </summary>
        protected EBInvalidCastException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
        {
        }
    }
}
