/*
 * Deletes an instance by sending HTTP DELETE to the given URI. Any success body is ignored, so a
 * successful delete resolves to null, while failures still go through the base class error
 * handling.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace WSGSharp
{
    internal class DeleteRequestMessage<T> : CrudRequestMessage, IDeleteRequestMessage<T>
    {
        public DeleteRequestMessage(string requestUri)
            : base(HttpMethod.Delete, requestUri)
        {
        }

        [System.Obsolete("Use ParseResponseAsync instead")]
        internal override object ParseResponse(HttpContent responseContent)
        {
            return null;
        }

        internal override Task<object> ParseResponseAsync(HttpContent responseContent)
        {
            return Task.FromResult((object)null);
        }
    }
}
