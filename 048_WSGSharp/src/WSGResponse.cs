using System;

namespace WSGSharp
{
    /// <summary>
    /// Wraps the result of an asynchronous WSG request
    /// </summary>
    public class WSGResponse : IWSGResponse
    {
        public WSGResponse(Exception error)
        {
            Error = error;
        }

        public Exception Error { get; }
    }

    /// <summary>
    /// Wraps the result of an asynchronous WSG request
    /// </summary>
    public class WSGResponse<T> : WSGResponse, IWSGResponse<T>
    {
        public WSGResponse(T executionResult) 
            : base(null)
        {
            Result = executionResult;
        }

        public WSGResponse(Exception executionError) 
            : base(executionError)
        {
        }

        /// <summary>
        /// Contains the result of the request, if any. May be null when asking for specific types of data, even if no exception
        /// occurred, such as an instance by id for an instance that does not exist.
        /// </summary>
        public T Result { get; }
    }
}
