/*
 * Sits in an HttpClient handler chain and lets an IHttpProxy wrap each outgoing request. When a
 * proxy is set, it receives the inner send delegate, the request and the token, and controls how
 * the inner handler is invoked. Without one, requests pass straight through.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace WSGSharp
{
    public class ProxyHttpMessageHandler : DelegatingHandler
    {
        private readonly IHttpProxy m_httpProxy;

        public ProxyHttpMessageHandler(IHttpProxy httpProxy)
        {
            m_httpProxy = httpProxy;
        }

        public ProxyHttpMessageHandler(HttpMessageHandler innerHandler, IHttpProxy httpProxy)
            : base(innerHandler)
        {
            m_httpProxy = httpProxy;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (m_httpProxy is null)
            {
                return base.SendAsync(request, cancellationToken);
            }

            return m_httpProxy.SendAsync(base.SendAsync, request, cancellationToken);
        }
    }
}
