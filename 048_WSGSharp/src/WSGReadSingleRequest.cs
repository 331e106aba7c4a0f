using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// Same as WSGReadRequest.cs, except this class returns one item of type T, not a list of items.
    /// </summary>
    /// <typeparam name="T">Generic type of response object</typeparam>
    internal class WSGReadSingleRequest<T> : WSGRequestBase<T>
    {
        private readonly ITreeBuilder m_outTreeBuilder;

        public WSGReadSingleRequest(System.Uri requestUri, ITreeBuilder outTreeBuilder) 
            : base(HttpMethod.Get, requestUri)
        {
            m_outTreeBuilder = outTreeBuilder;
        }

        protected override async Task<T> ParseContentAsync(HttpContent httpContent)
        {
            var result = await Parser.DeserializeObjectAsync<T>(httpContent, m_outTreeBuilder.ObjNode, jToken => jToken["instances"].SingleOrDefault()).ConfigureAwait(false);
            return result;
        }
    }
}
