// Stand-in for the maker's Bentley.Exceptions library (not served), the part that the DMS EC plug-ins call
// (added by H15): ThrowingPolicy, which hands an exception back to be thrown, and the exception kinds they throw.
using System;

namespace Bentley.Exceptions
{
    /// <summary>The point every exception passes before it is thrown.</summary>
    public static class ThrowingPolicy
    {
        public static Exception Apply(Exception exception)
        {
            return exception;
        }
    }

    /// <summary>A fault of the environment (missing file, schema, setting) rather than of the caller.</summary>
    [Serializable]
    public class EnvironmentalException : BaseException
    {
        public EnvironmentalException(string message = null, Exception innerException = null)
            : base(message, innerException)
        {
        }

        protected EnvironmentalException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
            : base(info, context)
        {
        }
    }

    /// <summary>A fault of the program itself (a broken assumption).</summary>
    public class ProgrammerException : BaseException
    {
        public ProgrammerException(string message = null, Exception innerException = null)
            : base(message, innerException)
        {
        }
    }

    /// <summary>An operation that the receiver does not support.</summary>
    public class OperationNotSupportedException : Exception
    {
        public OperationNotSupportedException(string message = null, Exception innerException = null)
            : base(message, innerException)
        {
        }
    }

    /// <summary>The base of the maker's exceptions.</summary>
    [Serializable]
    public class BaseException : Exception
    {
        public BaseException(string message = null, Exception innerException = null)
            : base(message, innerException)
        {
        }

        protected BaseException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
            : base(info, context)
        {
        }
    }

    public static class ExceptionExtensions
    {
        /// <summary>The exception as the throwing policy hands it back to be thrown.</summary>
        public static Exception Apply(this Exception exception) => ThrowingPolicy.Apply(exception);
    }
}
