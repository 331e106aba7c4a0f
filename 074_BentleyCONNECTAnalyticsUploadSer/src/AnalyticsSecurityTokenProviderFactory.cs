/*
 * Hands out one shared token provider and rebuilds it only when no provider exists yet or the
 * account token differs from the one it was last built from. Each provider wraps an
 * AnalyticsTokenProvider in a CachingTokenProvider with a ten-minute lifetime, so repeated calls
 * with the same token reuse cached access tokens. The sts and account arguments are not used.
 */
using System;
using System.Reflection;

using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    public class AnalyticsSecurityTokenProviderFactory : ISecurityTokenProviderFactory
        {
        private const int MaxTokenMinutes = 10;

        private ISecurityTokenProvider m_provider;
        private string m_cachedStsToken;

        public AnalyticsSecurityTokenProviderFactory()
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).trace("constructing AccessTokenFactory");
            }

        public ISecurityTokenProvider GetSecurityTokenProvider(Uri sts, string account, string accountToken)
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).trace("Fetching access token");

            // The comparison runs before the lock is taken. The lock then covers the rebuild, so
            // the provider and its token are replaced together.
            var sameToken = Object.Equals(m_cachedStsToken, accountToken);

            lock (this)
                {
                if (!sameToken || (null == m_provider))
                    {
                    var analyticsTokenProvider = new AnalyticsTokenProvider(accountToken);
                    m_provider = new CachingTokenProvider(analyticsTokenProvider, TimeSpan.FromMinutes(MaxTokenMinutes));                
                    m_cachedStsToken = accountToken;
                    }
                }

            return m_provider;
            }
        }
    }
