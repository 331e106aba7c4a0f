/*
 * Creates an instance by POSTing the given JObject as a UTF-8 JSON body. The created instance is
 * read from changedInstance.instanceAfterChange in the response and deserialized with the output
 * tree builder's root node.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    internal class WSGCreateRequest<T> : WSGRequestBase<T>
    {
        private readonly ITreeBuilder m_outTreeBuilder;

        public WSGCreateRequest(System.Uri requestUri, JObject requestObject, ITreeBuilder outTreeBuilder) 
            : base(HttpMethod.Post, requestUri, requestObject)
        {
            m_outTreeBuilder = outTreeBuilder;
        }

        protected override async Task<T> ParseContentAsync(HttpContent httpContent)
        {
            var result = await Parser.DeserializeObjectAsync<T>(httpContent, m_outTreeBuilder.ObjNode, jToken => jToken["changedInstance"]["instanceAfterChange"]).ConfigureAwait(false);
            return result;
        }
    }
}
