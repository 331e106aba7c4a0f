using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// Sends a request in place of the client's handler, e.g. to another server; sendFunc sends it on.
    /// </summary>
    public interface IHttpProxy
    {
        Task<HttpResponseMessage> SendAsync(Func<HttpRequestMessage, CancellationToken, Task<HttpResponseMessage>> sendFunc,
            HttpRequestMessage request, CancellationToken cancellationToken);
    }
}
