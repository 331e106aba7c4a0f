namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Collections.Generic;
    using System.Reflection;

    /// <summary>
    /// Security token provider that caches tokens of another provider for a given time span.
    /// </summary>
    public class CachingTokenProvider : ISecurityTokenProvider
    {
        private readonly ISecurityTokenProvider m_sourceProvider;
        private readonly TimeSpan m_expirationTimeSpan;
        private readonly Dictionary<string, CacheEntry> m_cache = new Dictionary<string, CacheEntry>();

        /// <summary>
        /// Constructor.
        /// </summary>
        public CachingTokenProvider(ISecurityTokenProvider sourceProvider, TimeSpan expirationTimeSpan)
        {
            m_sourceProvider = sourceProvider;
            m_expirationTimeSpan = expirationTimeSpan;
        }

        /// <summary>
        /// Returns a cached token for the realm, or requests a new one from the source provider.
        /// </summary>
        public ITokenHeader GetServiceSecurityToken(string serviceRealm)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).info("Retrieving Security token for realm {0}", serviceRealm);

            CacheEntry entry;
            lock (m_cache)
            {
                if (m_cache.TryGetValue(serviceRealm, out entry) && entry.ExpireTimeUtc > DateTime.UtcNow)
                {
                    return entry.Token;
                }
            }

            ITokenHeader token = m_sourceProvider.GetServiceSecurityToken(serviceRealm);
            CacheEntry newEntry = new CacheEntry
            {
                ExpireTimeUtc = DateTime.UtcNow + m_expirationTimeSpan,
                Token = token
            };

            lock (m_cache)
            {
                m_cache[serviceRealm] = newEntry;
            }

            return token;
        }

        /// <summary>
        /// Drops a suspected token from the cache and passes it on to the source provider.
        /// </summary>
        public void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).info("Accpeting a suspect token for realm {0}", serviceRealm);

            CacheEntry entry;
            lock (m_cache)
            {
                if (!m_cache.TryGetValue(serviceRealm, out entry) || entry.Token.Id != suspectedToken.Id)
                {
                    return;
                }

                m_cache.Remove(serviceRealm);
            }

            m_sourceProvider.TakeNoteOfSuspectedToken(serviceRealm, suspectedToken);
        }

        private class CacheEntry
        {
            public DateTime ExpireTimeUtc { get; set; }

            public ITokenHeader Token { get; set; }
        }
    }
}
