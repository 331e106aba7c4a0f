/*
 * Keeps one process-wide ExecutingAssemblyIdentityConfiguration and decides whether it may still
 * be reused. SetCachedConfig stores the configuration with an expiry time and a SHA-256 hash of
 * the managed configuration file. GetCachedConfig returns it only while the expiry has not passed
 * and the file still hashes to the same bytes; otherwise it clears the entry. Both static methods
 * work on a lazily created singleton and hold its lock for the whole operation, so a set and a get
 * never interleave.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.ProjectWise.Logging.Managed;
using System.Security.Cryptography;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    internal sealed class IdentityProviderConfigurationCache
    {
        /// <summary>
        /// Lazy&lt;T&gt; in its default mode creates the instance only once, even under concurrent
        /// first access, so every caller locks the same object.
        /// </summary>
        private static readonly Lazy<IdentityProviderConfigurationCache> CacheSingletonLazy = new Lazy<IdentityProviderConfigurationCache>(() => new IdentityProviderConfigurationCache());

        private static IdentityProviderConfigurationCache Cache { get { return CacheSingletonLazy.Value; } }

        private byte[] CachedConfigFileHash { get; set; }

        private object Lock { get; set; }

        private ExecutingAssemblyIdentityConfiguration CachedIdentityConfiguration { get; set; }

        private DateTime CachedConfigExpirationDate { get; set; }

        /// <summary>
        /// Reads the whole file on every call, which includes each GetCachedConfig while the entry
        /// is unexpired. An I/O error here propagates out of Set or Get, and the lock statement
        /// still releases the lock.
        /// </summary>
        private byte[] ComputeCurrentConfigHash()
        {
            Log.Debug<IdentityProviderConfigurationCache>("pwise.security.sts", this, "Computing config hash for current IdentityProviderRP config file.");
            using (var computeHash = SHA256.Create())
            {
                var config = ConfigurationHelper.GetManagedConfiguration();
                using (var stream = File.OpenRead(config.FilePath))
                    return computeHash.ComputeHash(stream);
            }
        }

        private IdentityProviderConfigurationCache()
        {
            Lock = new object();
        }

        public static void SetCachedConfig(ExecutingAssemblyIdentityConfiguration configToCache)
        {
            lock (Cache.Lock)
            {
                Log.Debug("pwise.security.sts", typeof(IdentityProviderConfigurationCache), "Caching current IdentityProviderRp configuration.");
                string configExpirationSpanString = ConfigurationHelper.TryGetAppSettingValue("CacheInvalidationIntervalMinutes");
                TimeSpan cacheExpirationSpan;
                int cacheExpirationMinutes;
                // The integer check runs first because TimeSpan.TryParse reads a bare 15 as 15
                // days, whereas here it means 15 minutes. Text such as 01:30:00 parses as 90
                // minutes, and empty or unparseable text falls back to 60 minutes.
                if (!string.IsNullOrEmpty(configExpirationSpanString) && int.TryParse(configExpirationSpanString, out cacheExpirationMinutes))
                    cacheExpirationSpan = TimeSpan.FromMinutes(cacheExpirationMinutes);
                else if (string.IsNullOrEmpty(configExpirationSpanString) || !TimeSpan.TryParse(configExpirationSpanString, out cacheExpirationSpan))
                    cacheExpirationSpan = TimeSpan.FromMinutes(60);

                Cache.CachedConfigFileHash = Cache.ComputeCurrentConfigHash();
                Cache.CachedConfigExpirationDate = DateTime.UtcNow.Add(cacheExpirationSpan);
                Cache.CachedIdentityConfiguration = configToCache;
                Log.Debug("pwise.security.sts", typeof(IdentityProviderConfigurationCache), "Config successfully cached.");
            }
        }

        public static ExecutingAssemblyIdentityConfiguration GetCachedConfig()
        {
            lock (Cache.Lock)
            {
                Log.Debug("pwise.security.sts", typeof(IdentityProviderConfigurationCache), "Attempting to retrieve currently cached IdentityProviderRp configuration.");
                if (Cache.CachedIdentityConfiguration == null)
                {
                    Log.Debug("pwise.security.sts", typeof(IdentityProviderConfigurationCache), "No IdentityProviderRp configuration currently cached.");
                    return null;
                }
                // Both conditions must hold. An expired entry, or an unexpired one whose file hash
                // differs, falls through and is cleared.
                if (DateTime.UtcNow < Cache.CachedConfigExpirationDate)
                {
                    var currentHash = Cache.ComputeCurrentConfigHash();
                    if (Cache.CachedConfigFileHash.SequenceEqual(currentHash))
                    {
                        Log.Debug("pwise.security.sts", typeof(IdentityProviderConfigurationCache), "Returning currently cached IdentityProviderRp configuration.");
                        return Cache.CachedIdentityConfiguration;
                    }
                }
                Log.Debug("pwise.security.sts", typeof(IdentityProviderConfigurationCache), "Currently cached config is no longer valid, invalidating.");
                // Once cleared, later calls return null at the first check without hashing the
                // file, until SetCachedConfig stores a new configuration.
                Cache.CachedIdentityConfiguration = null;
                return null;
            }
        }
    }
}
