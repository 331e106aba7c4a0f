/*
 * Fetches one instance, switching from GET to a POST $query request with a body when the URI
 * exceeds 2000 characters, just as the list query does.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Text;

namespace WSGSharp
{
    internal class GetRequestMessage<T> : SingleItemRequestMessage<T>
    {
        public GetRequestMessage(string requestUri, ITreeBuilder outTreeBuilder)
            : base(GetRequestMessageHelper.GetRequestHttpMethod(requestUri), GetRequestMessageHelper.GetRequestAbsoluteUri(requestUri), outTreeBuilder)
        {
            // Get the content for the http request and set it if the content is not null
            string httpRequestContent = GetRequestMessageHelper.GetRequestContent(requestUri);
            if (httpRequestContent != null)
            {
                RequestMessage.Content = new StringContent(httpRequestContent, Encoding.UTF8, "application/json");
            }
        }

        /// <summary>
        /// An empty instances array yields null, and more than one element makes SingleOrDefault
        /// throw.
        /// </summary>
        protected override Func<JObject, JToken> SelectNode => json => json["instances"].SingleOrDefault();
    }
}
