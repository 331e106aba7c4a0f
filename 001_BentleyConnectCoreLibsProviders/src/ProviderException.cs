using Bentley.REST.Yarc.Interfaces;
using System;
using System.Net;
using System.Runtime.Serialization;

namespace Bentley.ConnectCoreLibs.Providers
{
    /// <summary>
    /// The provider exception class when a provider execution fails (when IExecutionResult.IsSuccess is false).
    /// </summary>
    public class ProviderException : Exception
    {
        /// <summary>
        /// A general constructor that does std. provider exception mapping.
        /// </summary>
        /// <typeparam name="T">A type of a repository entity.</typeparam>
        /// <param name="executionResult">The IExecutionResult that holds information about our results.</param>
        /// <returns></returns>
        public static ProviderException CreateProviderExceptionFromResult<T>(IExecutionResult<T> executionResult) where T : IRepositoryEntity, new()
        {
            if (string.IsNullOrEmpty(executionResult.ResponsePhrase) && executionResult.Body == null)
                throw new Exception("Unknown ProviderException context! Body and ResponsePhrase are both empty.");

            var message = executionResult.ResponsePhrase;

            if (executionResult.Body != null && executionResult.Body.HasValues && executionResult.Body["errorMessage"] != null)
                message = executionResult.Body["errorMessage"].ToString();

            return new ProviderException(message)
            {
                StatusCode = executionResult.StatusCode,
                HttpMessage = executionResult.BodyLiteral
            };
        }

        /// <summary>
        /// A provider exception creation method that allows for the mapping of an error message, this allows for the removal of extra $s in the error message.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="executionResult"></param>
        /// <param name="messageMapper"></param>
        /// <returns></returns>
        public static ProviderException CreateProviderExceptionFromResult<T>(IExecutionResult<T> executionResult, IExceptionMapper messageMapper) where T : IRepositoryEntity, new()
        {
            if (string.IsNullOrEmpty(executionResult.ResponsePhrase) && executionResult.Body == null)
                throw new Exception("Unknown ProviderException context! Body and ResponsePhrase are both empty.");

            return new ProviderException(messageMapper.MapResultToMessage(executionResult.ResponsePhrase, executionResult.StatusCode, executionResult.Body))
            {
                StatusCode = executionResult.StatusCode,
                HttpMessage = executionResult.BodyLiteral
            };
        }

        /// <summary>
        /// Property for the status code of the request.
        /// </summary>
        public HttpStatusCode StatusCode { get; private set; }

        /// <summary>
        /// Property for the http body of the request.
        /// </summary>
        public string HttpMessage { get; private set; }





        #region CONSTRUCTORS

        public ProviderException()
            : base()
        {
        }

        public ProviderException(String message)
            : base(message)
        {
        }

        public ProviderException(String message, HttpStatusCode code)
            : base(message)
        {
            StatusCode = code;
        }

        public ProviderException(String message, Exception innerException)
            : base(message, innerException)
        {
        }

        public ProviderException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
        #endregion
    }
}
