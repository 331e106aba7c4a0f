/*
 * Resolves named service URLs for a region by querying a URL directory web service, keeping
 * results in a memory cache and a distributed backup. GetBuddiUrl and GetBuddiUrlSync share one
 * flow: build a cache key, read or fill the memory cache through FetchUrlFromBuddi, then refresh
 * the distributed backup. That flow runs inside a Polly fallback wrapped around a circuit breaker.
 * On failure the fallback tries the distributed backup, then FallbackUris, then throws. ClearCache
 * evicts memory entries by cancelling a token that each entry created here carries.
 */
using System;
using System.Collections.Generic;
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using Polly;
using Polly.Wrap;
using Polly.CircuitBreaker;
using System.Runtime.InteropServices;
using Microsoft.Extensions.Primitives;
using System.Net.Http;
using System.Net;
using Newtonsoft.Json;
using System.Threading.Tasks;
using System.Threading;

namespace Bentley.ConnectCoreLibs.Providers
{
    public sealed class BuddiUrlProvider : IBuddiUrlProvider
    {
        /// <summary>
        /// Its token is attached to each memory cache entry this class creates. ClearCache cancels
        /// and replaces it, so both reading it and swapping it happen under _cancelTokenLock.
        /// </summary>
        private CancellationTokenSource _cancelTokenSource;
        private readonly object _cancelTokenLock;
        private readonly HttpClient _client;
        private readonly IMemoryCache _cache;
        private readonly IDistributedCache _distCache;
        /// <summary>
        /// Supplies the base Uri, the default Region and CacheTTL; its FallbackUris is copied into
        /// _fallbackDict at construction.
        /// </summary>
        private readonly BuddiOptions _buddiOptions;
        private readonly ILogger<BuddiUrlProvider> _logger;
        private readonly AsyncPolicyWrap<Uri> _asyncPolicy;
        private readonly Policy<Uri> _syncPolicy;
        private readonly Dictionary<string, Uri> _fallbackDict;
        /// <summary>
        /// Names of the two Polly Context items. FALLBACK_CACHE_KEY holds the raw key, used for
        /// logging and the FallbackUris lookup. BACKUP_CACHE_KEY holds the memory cache key from
        /// which the distributed backup key is built.
        /// </summary>
        private const string FALLBACK_CACHE_KEY = "CacheKey";
        private const string BACKUP_CACHE_KEY = "BackupCacheKey";

        public BuddiUrlProvider(HttpClient httpClient, IMemoryCache cache, IDistributedCache distCache, BuddiOptions buddiOptions, ILogger<BuddiUrlProvider> logger)
        {
            _client = httpClient;
            _cache = cache;
            _buddiOptions = buddiOptions;
            _logger = logger;
            _fallbackDict = buddiOptions.FallbackUris;
            _distCache = distCache;
            _cancelTokenSource = new CancellationTokenSource();
            _cancelTokenLock = new object();

            // A policy that executes a circuit breaker and fall back strategy.
            var circuitBreakerAsyncPolicy = Policy.Handle<Exception>(e => !(e is ExternalException)).CircuitBreakerAsync(5, TimeSpan.FromMinutes(1));
            // Both breakers open after five consecutive handled exceptions and stay open for one
            // minute. ExternalException, thrown for HTTP 400, is neither counted nor caught, so it
            // reaches the caller directly. The breakers belong to this instance and are shared by
            // all keys; the sync and async paths keep separate counts.
            var circuitBreakerPolicy = Policy.Handle<Exception>(e => !(e is ExternalException)).CircuitBreaker(5, TimeSpan.FromMinutes(1));

            // The fallback is outermost. Any non-External exception from the delegate, including
            // BuddiUrlNotFoundException and the BrokenCircuitException raised while the breaker is
            // open, or a null result, is replaced by FallBackAsync. While the circuit is open the
            // delegate and its memory cache lookup are skipped, so even cached keys are served
            // from the fallback sources.
            _asyncPolicy = Policy<Uri>.Handle<Exception>(e => !(e is ExternalException))
                             .OrResult(result => result == null)
                             .FallbackAsync((context, token) => FallBackAsync(context), (ex, context) =>
                             {
                                 context.TryGetValue(FALLBACK_CACHE_KEY, out var bo);
                                 // When a null result triggered the fallback, ex.Exception is
                                 // null, so only the message with the key is logged.
                                 _logger.LogError(ex.Exception, $"Attempting fallback for BUDDI url {bo}");
                                 return Task.CompletedTask;
                             })
                             .WrapAsync(circuitBreakerAsyncPolicy);

            // Synchronous twin of _asyncPolicy, used only by GetBuddiUrlSync, with Fallback
            // supplying the replacement value.
            _syncPolicy = Policy<Uri>.Handle<Exception>(e => !(e is ExternalException))
                           .OrResult(result => result == null)
                           .Fallback((context, token) => Fallback(context), (ex, context) =>
                           {
                               context.TryGetValue(FALLBACK_CACHE_KEY, out var bo);
                               _logger.LogError(ex.Exception, $"Attempting fallback for BUDDI url {bo}");
                               return;
                           })
                           .Wrap(circuitBreakerPolicy);
        }

        #region Ims

        /// <summary>
        /// Gets the IMS URL as specified by BUDDI.
        /// </summary>
        public Task<Uri> GetImsUrl()
        {
            // Like every fixed-key getter here, this passes no region, so the request uses
            // BuddiOptions.Region and the cache key carries no region, e.g.
            // "buddi:IMS.FederatedAuth.Url".
            return GetBuddiUrl("IMS.FederatedAuth.Url");
        }

        #endregion

        /// <summary>
        /// Gets the Portal URL as specified by BUDDI.
        /// </summary>
        public Task<Uri> GetPortalUrl()
        {
            return GetBuddiUrl("ConnectPortalUrl");
        }

        /// <summary>
        /// Gets the CONNECT context service URL as specified by BUDDI.
        /// </summary>
        public Task<Uri> GetConnectedContextUrl()
        {
            return GetBuddiUrl("CONNECTEDContextService.URL");
        }

        /// <summary>
        /// Gets the RBAC URL as specified by BUDDI.
        /// </summary>
        public Task<Uri> GetRBACUrl()
        {
            return GetBuddiUrl("RBAC.Url");
        }

        /// <summary>
        /// Gets the IMS Search URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetImsSearchUrl()
        {
            return GetBuddiUrl("IMS.SearchService.URL");
        }

        /// <summary>
        /// Gets the Notifications URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetNotificationsUrl()
        {
            return GetBuddiUrl("NotificationServiceUrl");
        }

        /// <summary>
        /// Gets the Agreement Service URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetAgreementServiceUrl()
        {
            return GetBuddiUrl("AgreementServiceUrl");
        }
        
        public Task<Uri> GetAgreementPortalUrl()
        {
            return GetBuddiUrl("ConnectTermsOfServiceWithReturn");
        }

        /// <summary>
        /// Gets the iModelHub API url
        /// </summary>
        public Task<Uri> GetIModelHubUrl()
        {
            return GetBuddiUrl("iModelHubApi");
        }

        /// <summary>
        /// Gets the ProductSettings Service URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetProductSettingsServiceUrl()
        {
            return GetBuddiUrl("ProductSettingsService.RP");
        }

        /// <summary>
        /// Gets the Components Center Service URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetComponentCenterServiceUrl()
        {
            return GetBuddiUrl("ComponentsCenterService.URL");
        }

        /// <summary>
        /// Gets the IMS ActiveSTS URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetIMSActiveSTSUrl()
        {
            return GetBuddiUrl("IMS.ActiveSts.URL");
        }

        /// <summary>
        /// Gets the IMS FederationMetadata URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetIMSFederationMetadataUrl()
        {
            return GetBuddiUrl("IMS.FederationMetadata.Url");
        }

        /// <summary>
        /// Gets the IMS ActiveSTS Delegation URL as defined by BUDDI.
        /// </summary>
        public Task<Uri> GetIMSActiveSTSDelegationServiceUrl()
        {
            return this.GetBuddiUrl("ActiveSTSDelegationServiceUrl");
        }

        /// <summary>
        /// URL for Repository Federation Service
        /// </summary>
        public Task<Uri> GetRepositoryFederationServiceUrl()
        {
            return this.GetBuddiUrl("RepositoryFederationService.URL");
        }

        /// <summary>
        /// URL for UsageLogging Service
        /// </summary>
        public Task<Uri> GetUsageLoggingServicesRP()
        {
            return GetBuddiUrl("UsageLoggingServices.RP");
        }

        /// <summary>
        /// Gets a BUDDI url for a key and a region.
        /// </summary>
        public async Task<Uri> GetBuddiUrl(string buddiKey, int? buddiRegion = null)
        {
            // Checked before any policy runs, so an empty key neither trips the breaker nor
            // reaches the fallback.
            if (string.IsNullOrEmpty(buddiKey))
            {
                throw new ArgumentException("Buddi key string should not be null or empty.", nameof(buddiKey));
            }

            // Key "RBAC.Url" with region 102 gives "buddi:RBAC.Url:102"; without a region it gives
            // "buddi:RBAC.Url". An explicit region equal to the default still gets its own entry.
            var cacheKey = GetCacheKey(buddiKey, buddiRegion);

            // The context carries the key and the cache key into the fallback delegate, which
            // receives nothing else from this call.
            var context = new Context();
            context.Add(FALLBACK_CACHE_KEY, buddiKey);
            context.Add(BACKUP_CACHE_KEY, cacheKey);

            return await _asyncPolicy.ExecuteAsync(async c =>
            {
                var resolvedUrl = await _cache.GetOrCreateAsync(cacheKey, async entry =>
                {
                    // Runs only on a cache miss. The entry expires after CacheTTL or when
                    // ClearCache cancels the token captured here, whichever comes first.
                    entry.SetAbsoluteExpiration(_buddiOptions.CacheTTL);
                    lock (_cancelTokenLock)
                    {
                        entry.AddExpirationToken(new CancellationChangeToken(_cancelTokenSource.Token));
                    }

                    return await FetchUrlFromBuddi(buddiKey, buddiRegion);
                }).ConfigureAwait(false);

                // The backup is rewritten after every successful resolution, cache hit or not,
                // which renews its three-day expiry. A failure here is only logged, so a
                // distributed cache outage never sends a good result to the fallback.
                if (_distCache != null)
                {
                    try
                    {
                        // Stored under the cache key plus "_backup", e.g.
                        // "buddi:RBAC.Url:102_backup", the same key the fallback reads.
                        await _distCache.SetStringAsync(cacheKey + "_backup", resolvedUrl.ToString(),
                            new DistributedCacheEntryOptions { AbsoluteExpirationRelativeToNow = TimeSpan.FromDays(3) }).ConfigureAwait(false);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, $"Could not store backup for BUDDI url {buddiKey}");
                    }
                }

                return resolvedUrl;
            },
                context).ConfigureAwait(false);
        }

        /// <summary>
        /// Blocking counterpart of GetBuddiUrl with the same cache keys, memory entries and
        /// backups, run through _syncPolicy. The async fetch is waited on synchronously.
        /// </summary>
        public Uri GetBuddiUrlSync(string buddiKey, int? buddiRegion = null)
        {
            if (string.IsNullOrEmpty(buddiKey))
            {
                throw new ArgumentException("Buddi key string should not be null or empty.", nameof(buddiKey));
            }

            var cacheKey = GetCacheKey(buddiKey, buddiRegion);

            var context = new Context();
            context.Add(FALLBACK_CACHE_KEY, buddiKey);
            context.Add(BACKUP_CACHE_KEY, cacheKey);

            return _syncPolicy.Execute(c =>
            {
                var resolvedUrl = _cache.GetOrCreate(cacheKey, entry =>
                {
                    entry.SetAbsoluteExpiration(_buddiOptions.CacheTTL);
                    lock (_cancelTokenLock)
                    {
                        entry.AddExpirationToken(new CancellationChangeToken(_cancelTokenSource.Token));
                    }

                    return FetchUrlFromBuddi(buddiKey, buddiRegion).GetAwaiter().GetResult();
                });

                if (_distCache != null)
                {
                    try
                    {
                        _distCache.SetString(cacheKey + "_backup", resolvedUrl.ToString(),
                            new DistributedCacheEntryOptions { AbsoluteExpirationRelativeToNow = TimeSpan.FromDays(3) });
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, $"Could not store backup for BUDDI url {buddiKey}");
                    }
                }

                return resolvedUrl;
            },
           context);
        }

        // Clear the cache by acquiring new cancellation token source.
        public void ClearCache()
        {
            // Entries created before the swap hold the old token and expire on Cancel; later
            // entries get the new one. Distributed backups are left in place, so the fallback can
            // still use them.
            lock (_cancelTokenLock)
            {
                _cancelTokenSource.Cancel();
                _cancelTokenSource = new CancellationTokenSource();
            }
        }

        /// <summary>
        /// Requests one key from the directory service and turns its JSON reply into a Uri. The
        /// exception type decides what the policies do. ExternalException for HTTP 400 goes
        /// straight to the caller. InvalidOperationException for other failures and
        /// BuddiUrlNotFoundException for a missing URL count toward the breaker and trigger the
        /// fallback.
        /// </summary>
        private async Task<Uri> FetchUrlFromBuddi(string buddiKey, int? buddiRegion)
        {
            using (_logger.BeginScope(new { buddiKey, buddiRegion }))
            {
                _logger.LogDebug("Starting url resolution");

                string url = GetExactUrlForBuddi(buddiKey, buddiRegion);
                HttpResponseMessage msg = await _client.GetAsync(url).ConfigureAwait(false);

                BuddiJsonResponse jsonResult = null;

                if (!msg.IsSuccessStatusCode)
                {
                    _logger.LogError($"Error getting buddi url using url: {url}");

                    if (msg.StatusCode == HttpStatusCode.BadRequest)
                    {
                        throw new ExternalException("The request was formatted incorrectly and could not be completed");
                    }

                    throw new InvalidOperationException();
                }

                jsonResult = JsonConvert.DeserializeObject<BuddiJsonResponse>(
                    await msg.Content.ReadAsStringAsync().ConfigureAwait(false));

                var urlString = jsonResult.result.url;

                // The message is checked only when a URL string is present; an empty URL or the
                // not-found text both count as not found.
                if (string.IsNullOrEmpty(urlString) || jsonResult.resultInfo.message.Equals("URL not found!"))
                {
                    throw new BuddiUrlNotFoundException(string.Format("buddiKey: {0} was not found in BUDDI for region {1}", buddiKey, _buddiOptions.Region));
                }

                _logger.LogInformation($"Resolved URL : {urlString}");
                // new Uri throws UriFormatException for a relative or malformed string, and the
                // fallback policy handles that exception too.
                return new Uri(urlString);
            }
        }

        /// <summary>
        /// Builds the request address. Key "RBAC.Url" with no region and Region 102 gives
        /// "WebService/GetUrl?url=RBAC.Url&amp;region=102", resolved against the base. The key is
        /// inserted unescaped. By Uri rules, a base path without a trailing slash loses its last
        /// segment.
        /// </summary>
        private string GetExactUrlForBuddi(string buddiKey, int? buddiRegion)
        {
            var baseXUri = new Uri(_buddiOptions.Uri);
            var relativeUri = string.Format("WebService/GetUrl?url={0}&region={1}", buddiKey, buddiRegion ?? _buddiOptions.Region);
            return new Uri(baseXUri, relativeUri).AbsoluteUri;
        }

        private static string GetCacheKey(string buddiKey, int? buddiRegion)
        {
            if (buddiRegion.HasValue)
            {
                return $"buddi:{buddiKey}:{buddiRegion}";
            }

            return $"buddi:{buddiKey}";
        }

        /// <summary>
        /// Tries the distributed backup first, then FallbackUris, then throws
        /// BuddiUrlNotFoundException. That exception reaches the caller because fallback results
        /// are not handled again. A URL found here is not put into the memory cache, so the next
        /// call goes through the breaker again.
        /// </summary>
        private async Task<Uri> FallBackAsync(Context context)
        {
            context.TryGetValue(FALLBACK_CACHE_KEY, out var buddiKey);

            string url = null;

            // Try to look inside dist cache, if its enabled. When all other buddi machanisms fail.
            if (_distCache != null)
            {
                context.TryGetValue(BACKUP_CACHE_KEY, out var backupKey);
                // Normally uses the cache key from the context; if that item is absent, it
                // rebuilds a region-less key from the raw key.
                url = await _distCache.GetStringAsync(((string)backupKey ?? GetCacheKey((string)buddiKey, null)) + "_backup").ConfigureAwait(false);
            }

            if (!string.IsNullOrEmpty(url))
            {
                return new Uri(url);
            }

            if (_fallbackDict != null && _fallbackDict.ContainsKey((string)buddiKey))
            {
                return _fallbackDict[(string)buddiKey];
            }

            throw new BuddiUrlNotFoundException($"Call to buddi failed and fallback strategy failed.");
        }

        /// <summary>
        /// Synchronous copy of FallBackAsync with the same lookup order, used by _syncPolicy.
        /// </summary>
        private Uri Fallback(Context context)
        {
            context.TryGetValue(FALLBACK_CACHE_KEY, out var buddiKey);

            string url = null;

            // Try to look inside dist cache, if its enabled. When all other buddi machanisms fail.
            if (_distCache != null)
            {
                context.TryGetValue(BACKUP_CACHE_KEY, out var backupKey);
                url = _distCache.GetString(((string)backupKey ?? GetCacheKey((string)buddiKey, null)) + "_backup");
            }

            if (!string.IsNullOrEmpty(url))
            {
                return new Uri(url);
            }

            if (_fallbackDict != null && _fallbackDict.ContainsKey((string)buddiKey))
            {
                return _fallbackDict[(string)buddiKey];
            }

            throw new BuddiUrlNotFoundException($"Call to buddi failed and fallback strategy failed.");
        }       
    }
}
