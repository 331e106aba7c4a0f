using System;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Bentley.Bts.Utilities;

namespace WSGSharp
{
    /// <summary>
    /// Same as CRUDRequestMessage.cs, except this class returns one item of type T, not a list of items.
    /// </summary>
    /// <typeparam name="T">Generic type of response object</typeparam>
    internal abstract class SingleItemRequestMessage<T> : CrudRequestMessage, ISingleItemRequestMessage<T>
    {
        private readonly ITreeBuilder m_outTreeBuilder;

        protected SingleItemRequestMessage(HttpMethod method, string requestUri, ITreeBuilder outTreeBuilder)
            : base(method, requestUri)
        {
            m_outTreeBuilder = outTreeBuilder;
        }

        /// <summary>
        /// Specify how to select json node for conversion to object.
        /// </summary>
        protected abstract Func<JObject, JToken> SelectNode { get; }

        ///<inheritDoc/>
        [Obsolete("Use GetResponseAsync instead")]
        public new T Response => (T) base.Response;

        public new async Task<T> GetResponseAsync()
        {
            return (T) await base.GetResponseAsync().ConfigureAwait(false);
        }

        [Obsolete("Use ParseResponseAsync instead")]
        internal override object ParseResponse(HttpContent responseContent)
        {
            return AsyncBridge.Await(() => ParseResponseAsync(responseContent));
        }

        internal override async Task<object> ParseResponseAsync(HttpContent responseContent)
        {
            return await Parser.DeserializeObjectAsync<T>(responseContent, m_outTreeBuilder.ObjNode, SelectNode).ConfigureAwait(false);
        }
    }
}
