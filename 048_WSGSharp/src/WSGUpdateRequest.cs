/*
 * Sends an update as a POST and reads the result back from changedInstance.instanceAfterChange.
 * One constructor sends no body; the other serializes the input as an update using the input tree.
 * The response is always parsed with the separate output tree.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    internal class WSGUpdateRequest<T> : WSGRequestBase<T>
    {
        private readonly ITreeBuilder m_outTreeBuilder;

        public WSGUpdateRequest(System.Uri requestUri, ITreeBuilder outTreeBuilder)
            : base(HttpMethod.Post, requestUri)
        {
            m_outTreeBuilder = outTreeBuilder;
        }

        /// <summary>
        /// The body is built before the base constructor runs, so parser and inTreeBuilder must be
        /// non-null even though only outTreeBuilder is kept.
        /// </summary>
        public WSGUpdateRequest(T input, ITreeBuilder inTreeBuilder, System.Uri requestUri, ITreeBuilder outTreeBuilder, Parser parser)
            : base(HttpMethod.Post, requestUri, parser.SerializeObject(input, inTreeBuilder.ObjNode, Parser.SerializationReason.Update, false))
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
