/*
 * Defines an InvalidCastException subtype whose single-string constructor builds a fixed message
 * naming the target class, plus the parameterless, message-with-inner-exception and serialization
 * constructors.
 */
using System;
using System.Runtime.Serialization;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Represents errors that occur during casting at EB Gateway DLL
    /// </summary>
    [Serializable]
    public class EBInvalidCastException : InvalidCastException
    {
        public EBInvalidCastException() { }

        public EBInvalidCastException(string className)
            : base($"Specified cast is not valid. Cannot cast from object type to {className} type.")
        {
        }

        public EBInvalidCastException(string message, Exception innerException) : base(message, innerException) { }
        /// <summary>
        /// Lets the [Serializable] exception be rebuilt from serialized data.
        /// </summary>
        protected EBInvalidCastException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context) { }
    }
}
