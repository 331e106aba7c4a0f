using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Polly;
using Polly.Bulkhead;

namespace WSGSharp
{
    /// <summary>
    /// A custom HttpClientHandler that limits the number of concurrent requests
    /// </summary>
    public class ThrottlingHttpClientHandler : HttpClientHandler
    {
        private IAsyncPolicy m_executionPolicy;

        /// <summary>
        /// Initializes a new instance of the <see cref="ThrottlingHttpClientHandler"/>
        /// </summary>
        /// <param name="maxParallelRequests">The maximum number of requests this handler can make in parallel</param>
        public ThrottlingHttpClientHandler(int maxParallelRequests)
        {
            var retryPolicy = Policy.Handle<BulkheadRejectedException>()
                .WaitAndRetryForeverAsync(n => TimeSpan.FromMilliseconds(50 * n));

            var bulkheadPolicy = Policy.BulkheadAsync(maxParallelRequests, maxParallelRequests);

            m_executionPolicy = Policy.WrapAsync(retryPolicy, bulkheadPolicy);
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request,
            CancellationToken cancellationToken)
        {
            return m_executionPolicy.ExecuteAsync(
                ct => base.SendAsync(request, ct),
                cancellationToken);
        }
    }
}
