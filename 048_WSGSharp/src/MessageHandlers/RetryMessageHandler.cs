using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace WSGSharp.MessageHandlers
{
    /// <summary>
    /// Sends a request again when it fails on the way or the server is unavailable for the moment (502, 503, 504),
    /// waiting longer before each try.
    /// </summary>
    public class RetryMessageHandler : DelegatingHandler
    {
        private const int c_retryCount = 3;
        private static readonly TimeSpan s_firstDelay = TimeSpan.FromMilliseconds(200);

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            for (var attempt = 0; ; attempt++)
            {
                try
                {
                    var response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
                    if (attempt == c_retryCount || !IsTransient(response.StatusCode))
                    {
                        return response;
                    }

                    response.Dispose();
                }
                catch (HttpRequestException) when (attempt < c_retryCount)
                {
                }

                await Task.Delay(TimeSpan.FromTicks(s_firstDelay.Ticks << attempt), cancellationToken).ConfigureAwait(false);
            }
        }

        private static bool IsTransient(HttpStatusCode statusCode) =>
            statusCode == HttpStatusCode.BadGateway || statusCode == HttpStatusCode.ServiceUnavailable || statusCode == HttpStatusCode.GatewayTimeout;
    }
}
