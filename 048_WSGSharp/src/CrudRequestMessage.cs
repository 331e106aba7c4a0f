/*
 * Wraps one HttpRequestMessage for a CRUD call and turns its HttpResponseMessage into a result
 * object. The caller builds the request, sends it, passes the response to SetResponseMessage, and
 * only then reads GetResponseAsync or Response. Subclasses supply ParseResponseAsync for
 * successful bodies. A failed response throws an Error, or throws a plain Exception holding the
 * raw body, except a GET whose error id is InstanceNotFound, which yields null.
 */
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Bentley.Bts.Utilities;

namespace WSGSharp
{
    internal abstract class CrudRequestMessage : ICrudRequestMessage
    {
        /// <summary>
        /// Holds the single parse started by SetResponseMessage, so every await of GetResponseAsync
        /// shares it and the body is read once. It stays null until a response is set.
        /// </summary>
        private Task<object> m_responseTask;

        protected CrudRequestMessage(HttpMethod method, string requestUri)
        {
            RequestMessage = new HttpRequestMessage(method, requestUri);
        }

        /// <summary>
        /// Parse http response content and resolve response object
        /// </summary>
        /// <param name="responseContent">Http response content to be parsed</param>
        /// <returns>Parsed response object</returns>
        [Obsolete("Use ParseResponseAsync instead")]
        internal abstract object ParseResponse(HttpContent responseContent);
        internal abstract Task<object> ParseResponseAsync(HttpContent responseContent);

        ///<inheritDoc/>
        public HttpRequestMessage RequestMessage { get; }

        ///<inheritDoc/>
        [Obsolete("Use GetResponseAsync instead")]
        public object Response => AsyncBridge.Await(GetResponseAsync);

        public async Task<object> GetResponseAsync()
        {
            if (m_responseTask == null)
            {
                throw new InvalidOperationException("Response message was not set");
            }

            return await m_responseTask.ConfigureAwait(false);
        }

        public void SetResponseMessage(HttpResponseMessage responseMessage)
        {
            // The parse starts here rather than on first read. A null response or a parse failure
            // is stored in the task and is only thrown when GetResponseAsync is awaited.
            m_responseTask = GetResponseInternalAsync(responseMessage);
        }

        private async Task<object> GetResponseInternalAsync(HttpResponseMessage responseMessage)
        {
            if (responseMessage == null)
            {
                throw new InvalidOperationException("ResponseMessage is null");
            }

            if (responseMessage.IsSuccessStatusCode)
            {
                return await ParseResponseAsync(responseMessage.Content).ConfigureAwait(false);
            }
            
            var errorBody = await responseMessage.Content.ReadAsStringAsync().ConfigureAwait(false);

            Error error;
            try
            {
                // Any failure to read the body as a WSGServerError lands in the catch, which
                // rethrows the raw body text as a plain Exception.
                error = new Error(JsonConvert.DeserializeObject<WSGServerError>(errorBody));
            }
            catch
            {
                throw new Exception(errorBody);
            }

            // The function must return null if the instance doesn't exist
            if (RequestMessage.Method.Equals(HttpMethod.Get) && error.ErrorId != null
                && error.ErrorId.Equals("InstanceNotFound", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            // Error is an Exception, so every other server error is rethrown to the awaiting
            // caller, including InstanceNotFound on a DELETE or POST.
            throw error;
        }
    }
}
