/*
 * Tests BuddiUrlProvider against a LocalWsgServer. A URL key answered once by the service is kept
 * in the memory cache and serves later async and sync calls until ClearCache. When the service
 * answers 500 or 503, a last answer backed up in the distributed cache comes first, then the
 * configured fallback URI, and with neither a BuddiUrlNotFoundException. A throwing distributed
 * cache does not stop resolution, a 400 answer is not covered by the fallback, and an unknown or
 * empty key is refused.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Extensions.Options;
using LocalWsg;
using Xunit;

namespace Bentley.ConnectCoreLibs.Providers.Buddi.Tests
{
    public class BuddiUrlProviderTests
    {
        /// <summary>
        /// A successful service answer carrying the given URL and a result count of 1.
        /// </summary>
        private static string Answer(string url) =>
            @"{""result"":{""url"":""" + url + @"""},""resultInfo"":{""resultCount"":1,""message"":""Success""}}";

        /// <summary>
        /// Each provider gets a new MemoryCache, so no test sees another's cached URLs; requests go
        /// to the local server for region 102.
        /// </summary>
        private static BuddiUrlProvider Provider(LocalWsgServer server, IDistributedCache distributedCache = null,
            Dictionary<string, Uri> fallback = null)
        {
            var options = new BuddiOptions { Uri = server.BaseUri.AbsoluteUri, Region = 102, FallbackUris = fallback };
            options.Validate();
            return new BuddiUrlProvider(options.HttpClient, new MemoryCache(new MemoryCacheOptions()), distributedCache, options,
                NullLogger<BuddiUrlProvider>.Instance);
        }

        [Fact]
        public async Task TheServiceAnswersOnceAndTheCachedUrlServesTheNextCalls()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, Answer("https://ims.local/")) })
            {
                var provider = Provider(server);

                var first = await provider.GetImsUrl();
                // GetImsUrl resolves this same key, so this call and the sync call are answered
                // from the cache without a second request.
                var second = await provider.GetBuddiUrl("IMS.FederatedAuth.Url");
                var sync = provider.GetBuddiUrlSync("IMS.FederatedAuth.Url");

                Assert.Equal(new Uri("https://ims.local/"), first);
                Assert.Equal(first, second);
                Assert.Equal(first, sync);
                // The key and the region travel as query parameters of GetUrl.
                Assert.Equal("/WebService/GetUrl?url=IMS.FederatedAuth.Url&region=102", server.Requests.Single().Url);

                // ClearCache empties the memory cache, so the next call reaches the service again,
                // which makes two requests.
                provider.ClearCache();
                await provider.GetImsUrl();
                Assert.Equal(2, server.Requests.Count);
            }
        }

        [Fact]
        public async Task WhenTheServiceFailsTheFallbackUrlIsGiven()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(500, "") })
            {
                var provider = Provider(server, fallback: new Dictionary<string, Uri> { { "RBAC.Url", new Uri("https://rbac.fallback/") } });

                Assert.Equal(new Uri("https://rbac.fallback/"), await provider.GetRBACUrl());
                Assert.Equal(new Uri("https://rbac.fallback/"), provider.GetBuddiUrlSync("RBAC.Url"));
                // The portal URL has no fallback entry, so its failure surfaces as not found.
                await Assert.ThrowsAsync<BuddiUrlNotFoundException>(() => provider.GetPortalUrl());
            }
        }

        [Fact]
        public async Task TheDistributedBackupOfALastAnswerIsPreferredToTheFallback()
        {
            using (var server = new LocalWsgServer())
            {
                // Only the first request succeeds. After ClearCache the second request gets 503,
                // and the provider answers from the distributed backup of the first answer rather
                // than from the fallback.
                server.Respond = r => server.Requests.Count == 1 ? Tuple.Create(200, Answer("https://rbac.last/")) : Tuple.Create(503, "");
                var distributed = new MemoryDistributedCache(Options.Create(new MemoryDistributedCacheOptions()));
                var provider = Provider(server, distributed, new Dictionary<string, Uri> { { "RBAC.Url", new Uri("https://rbac.fallback/") } });

                await provider.GetRBACUrl();
                provider.ClearCache();

                Assert.Equal(new Uri("https://rbac.last/"), await provider.GetRBACUrl());
                // Two requests show the service was asked again before the backup was used.
                Assert.Equal(2, server.Requests.Count);
            }
        }

        [Fact]
        public async Task TheBackupOfARegionsAnswerServesThatRegion()
        {
            using (var server = new LocalWsgServer())
            {
                server.Respond = r => server.Requests.Count == 1 ? Tuple.Create(200, Answer("https://rbac.region5/")) : Tuple.Create(503, "");
                var distributed = new MemoryDistributedCache(Options.Create(new MemoryDistributedCacheOptions()));
                var provider = Provider(server, distributed, new Dictionary<string, Uri> { { "RBAC.Url", new Uri("https://rbac.fallback/") } });

                // The answer is fetched for region 5, not the configured 102, and its backup later
                // serves region 5 calls, both async and sync.
                await provider.GetBuddiUrl("RBAC.Url", 5);
                provider.ClearCache();

                Assert.Equal(new Uri("https://rbac.region5/"), await provider.GetBuddiUrl("RBAC.Url", 5));
                Assert.Equal(new Uri("https://rbac.region5/"), provider.GetBuddiUrlSync("RBAC.Url", 5));
            }
        }

        // A distributed cache whose server is down: every call fails.
        private sealed class UnavailableCache : IDistributedCache
        {
            public byte[] Get(string key) => throw new InvalidOperationException("down");
            public Task<byte[]> GetAsync(string key, CancellationToken token = default) => throw new InvalidOperationException("down");
            public void Set(string key, byte[] value, DistributedCacheEntryOptions options) => throw new InvalidOperationException("down");
            public Task SetAsync(string key, byte[] value, DistributedCacheEntryOptions options, CancellationToken token = default) => throw new InvalidOperationException("down");
            public void Refresh(string key) => throw new InvalidOperationException("down");
            public Task RefreshAsync(string key, CancellationToken token = default) => throw new InvalidOperationException("down");
            public void Remove(string key) => throw new InvalidOperationException("down");
            public Task RemoveAsync(string key, CancellationToken token = default) => throw new InvalidOperationException("down");
        }

        [Fact]
        public async Task AResolvedUrlIsGivenWhileTheDistributedCacheIsDown()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, Answer("https://rbac.local/")) })
            {
                // Every distributed cache call throws, yet both the async and the sync call return
                // the service's URL.
                var provider = Provider(server, new UnavailableCache());

                Assert.Equal(new Uri("https://rbac.local/"), await provider.GetRBACUrl());
                Assert.Equal(new Uri("https://rbac.local/"), provider.GetBuddiUrlSync("RBAC.Url"));
            }
        }

        [Fact]
        public async Task ABadRequestIsNotCoveredByTheFallback()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(400, "") })
            {
                var provider = Provider(server, fallback: new Dictionary<string, Uri> { { "RBAC.Url", new Uri("https://rbac.fallback/") } });

                // A 400 answer raises ExternalException even though RBAC.Url has a fallback.
                await Assert.ThrowsAsync<ExternalException>(() => provider.GetRBACUrl());
            }
        }

        [Fact]
        public async Task AnUnknownKeyIsNotFoundAndAnEmptyKeyRefused()
        {
            // A 200 answer with an empty url and a not-found message counts as not found.
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, @"{""result"":{""url"":""""},""resultInfo"":{""message"":""URL not found!""}}") })
            {
                var provider = Provider(server);

                await Assert.ThrowsAsync<BuddiUrlNotFoundException>(() => provider.GetBuddiUrl("No.Such.Key"));
                await Assert.ThrowsAsync<ArgumentException>(() => provider.GetBuddiUrl(""));
            }
        }
    }
}
