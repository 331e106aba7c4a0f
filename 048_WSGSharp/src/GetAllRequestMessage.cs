/*
 * Runs a query that returns a list. The length of the request URI decides between GET and a POST
 * to the $query endpoint, and the instances array of a successful body is deserialized element by
 * element into T.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Bentley.Bts.Utilities;

namespace WSGSharp
{
    internal class GetAllRequestMessage<T> : CrudRequestMessage, IGetAllRequestMessage<T>
    {
        protected internal readonly ITreeBuilder OutTreeBuilder;

        public GetAllRequestMessage(string requestUri, ITreeBuilder outTreeBuilder)
            : base(GetRequestMessageHelper.GetRequestHttpMethod(requestUri), GetRequestMessageHelper.GetRequestAbsoluteUri(requestUri))
        {
            OutTreeBuilder = outTreeBuilder;

            // Get the content for the http request and set it if the content is not null
            string httpRequestContent = GetRequestMessageHelper.GetRequestContent(requestUri);
            // Content is non-null only when the URI is over 2000 characters. In that case the
            // query string from the '?' onward becomes a JSON-typed body: a 2500-character
            // ...Class?$filter=... is sent as a POST to ...Class/$query with the body
            // ?$filter=....
            if (httpRequestContent != null)
            {
                RequestMessage.Content = new StringContent(httpRequestContent, Encoding.UTF8, "application/json");
            }
        }

        ///<inheritDoc/>
        [Obsolete("Use GetResponseAsync instead")]
        public new IEnumerable<T> Response => (IEnumerable<T>) base.Response;

        public new async Task<IEnumerable<T>> GetResponseAsync()
        {
            // A null base result, which is the GET InstanceNotFound case, casts to null rather
            // than to an empty sequence.
            return (IEnumerable<T>) await base.GetResponseAsync().ConfigureAwait(false);
        }

        [Obsolete("Use ParseResponseAsync instead")]
        internal override object ParseResponse(HttpContent responseContent)
        {
            return AsyncBridge.Await(() => ParseResponseAsync(responseContent));
        }

        internal override async Task<object> ParseResponseAsync(HttpContent responseContent)
        {
            JObject json = JObject.Parse(await responseContent.ReadAsStringAsync().ConfigureAwait(false));
            // ToArray makes every element deserialize inside the task, so parse errors surface
            // from GetResponseAsync and not during later enumeration.
            return json["instances"].Select(x => Parser.DeserializeObject<T>(x, OutTreeBuilder.ObjNode)).ToArray();
        }
    }
}
