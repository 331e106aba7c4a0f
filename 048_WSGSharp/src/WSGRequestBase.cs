using System;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using System.Text;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// A base class for implementing WSG requests. The work of all methods is delegated to the concrete classes, you need
    /// only implement methods related to the particular operation - i.e. you may specify a method for parsing the content
    /// of an http response, but how and whether that result is passed via the call `WSGRequestBase.ConstructResponseAsync` is up to the
    /// concrete class implementation.
    /// </summary>
    internal abstract class WSGRequestBase : IWSGRequestMessage
    {
        private readonly HttpRequestMessage m_httpRequestMessage;

        protected WSGRequestBase(HttpMethod httpMethod, Uri requestUri)
        {
            m_httpRequestMessage = new HttpRequestMessage(httpMethod, requestUri);
        }

        protected WSGRequestBase(HttpMethod httpMethod, Uri requestUri, JObject requestObject)
        {
            m_httpRequestMessage = new HttpRequestMessage(httpMethod, requestUri)
            {
                Content = new StringContent(requestObject.ToString(), Encoding.UTF8, "application/json")
            };
        }

        HttpRequestMessage IWSGRequestMessage.RequestMessage => m_httpRequestMessage;
    }

    internal abstract class WSGRequestBase<T> : WSGRequestBase, IWSGRequestMessage<IWSGResponse<T>>
    {
        protected WSGRequestBase(HttpMethod httpMethod, Uri requestUri)
            : base(httpMethod, requestUri)
        {
        }

        protected WSGRequestBase(HttpMethod httpMethod, Uri requestUri, JObject requestObject)
            : base(httpMethod, requestUri, requestObject)
        {
        }

        public async Task<IWSGResponse<T>> ConstructResponseAsync(HttpResponseMessage responseMessage)
        {
            if (responseMessage.IsSuccessStatusCode)
            {
                var responseObject = await ParseContentAsync(responseMessage.Content).ConfigureAwait(false);
                return new WSGResponse<T>(responseObject);
            }

            var errorBody = await responseMessage.Content.ReadAsStringAsync().ConfigureAwait(false);
            Exception exception;
            try
            {
                var wsgServerError = new Error(Newtonsoft.Json.JsonConvert.DeserializeObject<WSGServerError>(errorBody));
                // A missing instance on a read is not reported as an error
                if (((IWSGRequestMessage) this).RequestMessage.Method.Equals(HttpMethod.Get))
                {
                    if (wsgServerError.ErrorId?.Equals("InstanceNotFound", StringComparison.OrdinalIgnoreCase) ?? false)
                    {
                        wsgServerError = null;
                    }
                }

                exception = wsgServerError;
            }

            catch
            {
                 exception = new Exception(errorBody);
            }

            return new WSGResponse<T>(exception);
        }

        protected abstract Task<T> ParseContentAsync(HttpContent httpContent);
    }
}
