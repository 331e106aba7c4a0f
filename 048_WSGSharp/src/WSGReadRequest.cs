/*
 * Reads a list of instances with a GET request. The response's instances token, taken only when it
 * is a JSON array, is deserialized into a sequence of T, and error responses are returned inside
 * the response rather than thrown.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    internal class WSGReadRequest<T> : WSGRequestBase<IEnumerable<T>>
    {
        private readonly ITreeBuilder m_outTreeBuilder;

        public WSGReadRequest(System.Uri requestUri, ITreeBuilder outTreeBuilder) 
            : base(HttpMethod.Get, requestUri)
        {
            m_outTreeBuilder = outTreeBuilder;
        }

        protected override async Task<IEnumerable<T>> ParseContentAsync(HttpContent httpContent)
        {
            var result = await Parser.DeserializeObjectsAsync<T>(httpContent, m_outTreeBuilder.ObjNode,  jToken => jToken["instances"] as JArray).ConfigureAwait(false);
            return result;
        }
    }
}
