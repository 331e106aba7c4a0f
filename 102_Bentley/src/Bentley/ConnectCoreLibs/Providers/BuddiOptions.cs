/*
 * Holds settings for the URL directory provider. Uri is the service base address and Region is the
 * default region when a call passes none. CacheTTL is the memory cache lifetime, one hour by
 * default. FallbackUris maps keys to last-resort addresses. Validate checks Uri and Region through
 * Guard and creates an HttpClient when none was set.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using Bentley.ConnectCoreLibs.Common;
using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Caching.Memory;

namespace Bentley.ConnectCoreLibs.Providers
{
    public class BuddiOptions
    {
        public string Uri { get; set; } = "https://url-directory.example";
        public int Region { get; set; }
        public IMemoryCache MemoryCache { get; set; }
        public TimeSpan CacheTTL { get; set; } = TimeSpan.FromHours(1);
        public IDistributedCache DistributedCache { get; set; }
        public Dictionary<string, Uri> FallbackUris { get; set; }
        public HttpClient HttpClient { get; set; }

        public void Validate()
        {
            Guard.ArgumentNotNullOrEmptyString(Uri, nameof(Uri));
            Guard.ArgumentNotNegativeValue(Region, nameof(Region));
            HttpClient = HttpClient ?? new HttpClient();
        }
    }
}
