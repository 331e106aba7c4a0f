namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.IO;
    using System.Net;
    using System.Reflection;
    using RequestMethod = WebRequestor.RequestMethod;

    /// <summary>
    /// Issues text requests through a requestor, synchronously or asynchronously.
    /// </summary>
    public static class WebRequestHelper
    {
        /// <summary>
        /// Sends the request (with the body, where getBody gives one) and returns the parsed response.
        /// </summary>
        public static T IssueSyncRequest<T>(WebRequestor requestor, Uri uri, RequestMethod method, Func<string> getBody, Func<string, T> parseResponse)
        {
            LoggingExtensions.GetLogger<WebRequestor>(null, MethodBase.GetCurrentMethod()).debug("{0} {1}", method, uri);
            WebRequest request = requestor.MakeRequest(uri, method);
            string body = getBody != null ? getBody() : null;
            if (body != null)
            {
                new TextRequestStreamer().WriteBody(body, request.GetRequestStream());
            }

            using (WebResponse response = request.GetResponse())
            using (Stream stream = response.GetResponseStream())
            {
                return parseResponse(new TextRequestStreamer().ReadResponse(stream));
            }
        }

        /// <summary>
        /// Starts the request (with the body, where getBody gives one); onResponse gets the response text,
        /// onFailed the error. cancelAction aborts the request.
        /// </summary>
        public static void IssueAsyncRequest(WebRequestor requestor, Uri uri, RequestMethod method, Func<string> getBody,
            Action<Exception> onFailed, Action<string> onResponse, out Action cancelAction)
        {
            LoggingExtensions.GetLogger<WebRequestor>(null, MethodBase.GetCurrentMethod()).debug("{0} {1}", method, uri);
            WebRequest request = requestor.MakeRequest(uri, method);
            string body = getBody != null ? getBody() : null;
            var asyncRequest = new AsyncWebRequest<string, string>(request, new TextRequestStreamer(), body, onFailed, onResponse);
            cancelAction = asyncRequest.Cancel;
            asyncRequest.Start();
        }
    }
}
