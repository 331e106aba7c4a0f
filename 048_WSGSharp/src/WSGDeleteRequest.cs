/*
 * Sends a DELETE request with no body, whose successful result is always default(T). It also
 * serves as a request producing the non-generic response, which carries only the error from the
 * shared response handling.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace WSGSharp
{
    internal class WSGDeleteRequest<T> : WSGRequestBase<T>, IWSGRequestMessage<IWSGResponse>
    {
        public WSGDeleteRequest(Uri requestUri) 
            : base(HttpMethod.Delete, requestUri)
        {
        }

        protected override Task<T> ParseContentAsync(HttpContent httpContent)
        {
            return Task.FromResult(default(T));
        }

        async Task<IWSGResponse> IWSGRequestMessage<IWSGResponse>.ConstructResponseAsync(HttpResponseMessage responseMessage)
        {
            return await ConstructResponseAsync(responseMessage).ConfigureAwait(false);
        }
    }
}
