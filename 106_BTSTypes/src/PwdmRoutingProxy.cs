/*
 * Sends each HTTP request either to its own address or to a server address looked up for its
 * project. Only repository ids that parse as a GUID and are not in the disabled set are rerouted.
 * For those, the host and port are swapped for the looked-up URL and the request is sent. Any
 * failure other than cancellation disables routing for that project and resends the request to its
 * original address.
 */
namespace BTSTypes
{
    using System;
    using System.Collections.Generic;
    using System.Net;
    using System.Net.Http;
    using System.Threading;
    using System.Threading.Tasks;
    using BTSTypes.Utilities;
    using WSGSharp;
    using SupplyChain.Authentication.TokenProviders;

    public class PwdmRoutingProxy : IHttpProxy
    {
        /// <summary>
        /// SendAsync turns these statuses from the routed server into an exception, so they take
        /// the same fallback path as a network error.
        /// </summary>
        private static readonly List<HttpStatusCode> BadHttpStatusCodes = new List<HttpStatusCode>()
        {
            HttpStatusCode.BadGateway,
            HttpStatusCode.ServiceUnavailable,
            HttpStatusCode.GatewayTimeout
        };

        /// <summary>
        /// A null id, or a name such as "BTS--Global", fails TryParse and is sent unchanged.
        /// </summary>
        private Func<string, bool> IsRoutableRepository = repositoryString => 
            Guid.TryParse(repositoryString, out Guid _);

        private readonly CachedProducer<string, ProduceKey> m_repositoryCachedProducer;
        private readonly Operations m_operations;
        private readonly PerProjectDisabledRoutingSet m_perProjectDisabledRoutingSet = new PerProjectDisabledRoutingSet();

        public PwdmRoutingProxy(string url, string repositoryName, string schemaName, int version,
            ProductInfo currentProductInfo, ITokenProvider tokenProvider)
        {
            m_operations = new Operations(new Client(url, repositoryName, schemaName, version, currentProductInfo,
                tokenProvider, false));

            // The producer asks the server for the project's URL using both key parts, while the
            // second lambda reduces each key to its repository id alone.
            m_repositoryCachedProducer = new CachedProducer<string, ProduceKey>($"RepositoryUrlCache",
                key => m_operations.GetServerlUrlByProject(key.RepositoryId, key.AuthenticationToken),
                key => key.RepositoryId);
        }

        private struct ProduceKey
        {
            public ProduceKey(string repositoryId, string authenticationToken)
            {
                RepositoryId = repositoryId;
                AuthenticationToken = authenticationToken;
            }
            public string RepositoryId { get; set; }
            public string AuthenticationToken { get; set; }
        }

        /// <summary>
        /// Only the presence of a project id matters here; every entry stores the same shared
        /// placeholder object.
        /// </summary>
        private class PerProjectDisabledRoutingSet
        {
            private InfoMemoryCache<object> m_disabledCached = new InfoMemoryCache<object>("DisabledRoutingSetCache");
            private static object s_object = new object();

            public void DisableRouting(string projectGuidStr)
            {
                m_disabledCached.SetCacheValue(projectGuidStr, s_object);
            }

            public bool IsRoutingDisabled(string projectGuidStr)
            {
                return m_disabledCached.Contains(projectGuidStr);
            }
        }

        public async Task<HttpResponseMessage> SendAsync(Func<HttpRequestMessage, CancellationToken, Task<HttpResponseMessage>> sendFunc, HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var projectGuidStr = await Client.TryExtractRepositoryAsync(request, cancellationToken).ConfigureAwait(false);
            if (projectGuidStr == null)
            {
                Logger.Warn($"Repository id does not exist in url {request.RequestUri}", null);
            }
            // A null id from the extraction above also ends up here, because TryParse rejects it
            // before the disabled set is checked.
            if (!IsRoutableRepository(projectGuidStr) || m_perProjectDisabledRoutingSet.IsRoutingDisabled(projectGuidStr))
            {
                Logger.Debug($"{request.Method} {request.RequestUri}", null);
                return await sendFunc(request, cancellationToken).ConfigureAwait(false);
            }
         var recentSerelUrl =   m_repositoryCachedProducer.GetCachedOrProduce(new ProduceKey(projectGuidStr,
                request.Headers.Authorization.ToString()));
            Uri recentUri = new Uri(recentSerelUrl);
            // Keeps the request's scheme, path and query but takes host and port from the
            // looked-up URL. For example, a request on port 443 goes to the looked-up host on 8443
            // if that URL names 8443.
            var builder = new UriBuilder(request.RequestUri.Scheme, recentUri.Host, recentUri.Port,
                request.RequestUri.AbsolutePath, request.RequestUri.Query);
            

            var originalUri = request.RequestUri;
            request.RequestUri = builder.Uri;

            try
            {
                Logger.Debug($"{request.Method} {request.RequestUri}", null);

                var result = await sendFunc(request, cancellationToken).ConfigureAwait(false);
                if (BadHttpStatusCodes.Contains(result.StatusCode))
                {
                    throw new HttpRequestException($"Request failed. Status Code: {result.StatusCode}");
                }
                return result;
            }
            catch (TaskCanceledException)
            {
                // Cancellation is rethrown before the general handler, so it neither disables
                // routing nor triggers a resend.
                throw;
            }
            catch (Exception e)
            {
                Logger.Warn("Could not send request. Disabling SmartRouting for project " + projectGuidStr, e);
                // Also reached for the 502, 503 and 504 exception thrown above; later calls for
                // this project skip routing while its entry remains in the set.
                m_perProjectDisabledRoutingSet.DisableRouting(projectGuidStr);

                request.RequestUri = originalUri;

                Logger.Debug($"{request.Method} {request.RequestUri}", null);
                // The resend's result is returned as is, with no status check and no further
                // fallback.
                return await sendFunc(request, cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
