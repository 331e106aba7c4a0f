/*
 * Uses the same shared-provider pattern as the analytics factory, but for the IMS token provider.
 * It rebuilds only when no provider exists yet or when the STS URI, account or account token
 * differs from the cached three. Each new BentleyImsTokenProvider is wrapped in a
 * CachingTokenProvider that keeps tokens for 45 minutes.
 */
using System;
using System.Reflection;

using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    public class ImsSecurityTokenProviderFactory : ISecurityTokenProviderFactory
        {
        const double MaxTokenMinutes = 45;

        private ISecurityTokenProvider m_provider;
        private Uri m_cachedStsUri;
        private string m_cachedStsAccout;
        private string m_cachedStsToken;

        public ImsSecurityTokenProviderFactory()
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).trace("constructing AccessTokenFactory");
            }

        public ISecurityTokenProvider GetSecurityTokenProvider(Uri sts, string account, string accountToken)
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).trace("Fetching access token");

            // All three values must match for reuse. Object.Equals treats two nulls as equal, so a
            // first call with all-null arguments still builds a provider only because m_provider
            // is null.
            bool sameToken = (Object.Equals(m_cachedStsUri, sts) && Object.Equals(m_cachedStsAccout, account) && Object.Equals(m_cachedStsToken, accountToken));

            lock (this)
                {
                if (!sameToken || (null == m_provider))
                    {
                    var bentleyImsTokenProvider = new BentleyImsTokenProvider(sts, account, accountToken);
                    m_provider = new CachingTokenProvider(bentleyImsTokenProvider, TimeSpan.FromMinutes(MaxTokenMinutes));
                    m_cachedStsUri = sts;
                    m_cachedStsAccout = account;
                    m_cachedStsToken = accountToken;
                    }
                }

            return m_provider;
            }
        }
    }
