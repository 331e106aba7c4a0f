namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Collections.Generic;
    using System.Net;

    /// <summary>
    /// Creates web requests for a given address and method.
    /// </summary>
    public class WebRequestor
    {
        /// <summary>
        /// HTTP methods supported by the requestor.
        /// </summary>
        public enum RequestMethod
        {
            Post = 1,
            Put = 2,
            Get = 3,
            Delete = 4,
        }

        private string MethodToString(RequestMethod method)
        {
            switch (method)
            {
                case RequestMethod.Get:
                    return "GET";
                case RequestMethod.Put:
                    return "PUT";
                case RequestMethod.Post:
                    return "POST";
                case RequestMethod.Delete:
                    return "DELETE";
                default:
                    throw new KeyNotFoundException("method");
            }
        }

        /// <summary>
        /// Creates a web request for the given address and method.
        /// </summary>
        public virtual WebRequest MakeRequest(Uri uri, RequestMethod method)
        {
            WebRequest request = WebRequest.Create(uri);
            request.Method = MethodToString(method);

            HttpWebRequest httpRequest = request as HttpWebRequest;
            if (httpRequest != null)
            {
                httpRequest.UserAgent = UserAgent.String;
            }

            return request;
        }
    }
}
