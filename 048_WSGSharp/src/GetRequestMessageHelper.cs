using System;
using System.Net.Http;

namespace WSGSharp
{
    internal static class GetRequestMessageHelper
    {
        // The actual limit is determined by the server, but this seems to be a reasonable limit commonly used
        private const int MAXIMUM_GET_REQUEST_URL_LENGTH = 2000;

        /// <summary>
        /// Determines which http method should be used when sending a request
        /// </summary>
        /// <param name="requestUri">Request uri</param>
        /// <returns>Http method to be used</returns>
        public static HttpMethod GetRequestHttpMethod(string requestUri)
        {
            if (requestUri.Length > MAXIMUM_GET_REQUEST_URL_LENGTH)
            {
                return HttpMethod.Post;
            }

            return HttpMethod.Get;
        }

        /// <summary>
        /// Gets the URI for the request.
        /// </summary>
        /// <param name="requestUri">The set request URI.</param>
        /// <returns>The request URI consistent with the HTTP method used.</returns>
        public static string GetRequestAbsoluteUri(string requestUri)
        {
            HttpMethod httpRequestMethod = GetRequestHttpMethod(requestUri);

            if (HttpMethod.Get == httpRequestMethod)
            {
                return requestUri;
            }

            if (HttpMethod.Post == httpRequestMethod)
            {
                return requestUri.Substring(0, requestUri.IndexOf('?')) + "/$query";
            }

            throw new ArgumentOutOfRangeException();
        }

        /// <summary>
        /// Gets the content for the request.
        /// </summary>
        /// <param name="requestUri">The set request uri and content.</param>
        /// <returns>Returns null if no content is needed or returns the content for the http request.</returns>
        public static string GetRequestContent(string requestUri)
        {
            HttpMethod httpRequestMethod = GetRequestHttpMethod(requestUri);

            if (HttpMethod.Get == httpRequestMethod)
            {
                return null;
            }

            if (HttpMethod.Post == httpRequestMethod)
            {
                return requestUri.Substring(requestUri.IndexOf('?'));
            }

            throw new ArgumentOutOfRangeException();
        }
    }
}
