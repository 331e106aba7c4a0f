using System;
using System.Net.Http;

namespace WSGSharp
{
    /// <summary>
    /// The request that carries a WSG $batch (multipart/mixed) of requests.
    /// </summary>
    public class WsgRequestBatchMessage : HttpRequestMessage
    {
        public WsgRequestBatchMessage(HttpMethod method, Uri requestUri)
            : base(method, requestUri)
        {
        }
    }
}
