/*
 * Resolves and caches the service endpoints the gateway uses and reports the current sign-in
 * state. The constructor first adjusts process-wide HTTP settings. It then takes an
 * IBuddiUrlProvider from the shared service provider and looks up the portal, service and
 * supply-chain URLs once. After that, PortalUri, BtsUrl and SupplyChainPortalUrl return the cached
 * strings. Login state and user email are read from the OidcLogin singleton on every access.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Net.Security;
using System.Net.Http;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Common.DependencyInjection;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Bentley.ConnectCoreLibs.Providers.Abstractions;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    class Connection : IUrlProvider
    {
        string m_btsUrl;
        readonly IBuddiUrlProvider m_buddiProvider;
        const string LOCAL_URL_SERVER = null;
        const string LOCAL_URL_PORTAL = null;

        public string PortalUri { get; private set; }
        public string SupplyChainPortalUrl { get; private set; }

        internal delegate void Login ();
        internal delegate void Logout ();

        /// <summary>
        /// This callback is installed only when SSL validation is turned off in configuration, and
        /// it returns true only when the policy errors value is None.
        /// </summary>
        static bool SkipSslCertificateValidation(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate,
            System.Security.Cryptography.X509Certificates.X509Chain chain,
            System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        public Connection()
        {
            // The bitwise OR adds TLS 1.2 to the enabled protocols and keeps any protocols that
            // were already enabled; the setting applies to the whole process.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;

            if (!Gateway.Connection.WebConfiguration.IsSslValidationEnabled)
            {
                // The callback is a static, process-wide setting, so it affects every later
                // connection made through ServicePointManager, not just this instance.
                ServicePointManager.ServerCertificateValidationCallback = SkipSslCertificateValidation;
            }

            m_buddiProvider = ServiceProviderServiceExtensions.GetRequiredService<IBuddiUrlProvider>(ServiceProviderInstance.Instance);

            // The lookups run before the storage setting below, so if a lookup throws out of the
            // constructor, that setting is not applied.
            CacheUrs();

            Microsoft.Azure.Storage.CloudStorageAccount.UseV1MD5 = false;
        }

        void CacheUrs()
        {
            PortalUri = m_buddiProvider.GetBuddiUrlSync("BTSPortal.URL", null).AbsoluteUri;

            if (PortalUri == null)
            {
                throw new Exception(Deliverables.Gateway.Properties.Resources.Connection_CacheUrs_Failed_to_get_portal_url);
            }

            m_btsUrl = m_buddiProvider.GetBuddiUrlSync("BTSSvc.URL", null).AbsoluteUri;

            if (m_btsUrl == null)
            {
                throw new Exception(Deliverables.Gateway.Properties.Resources.Connection_CacheUrs_Failed_to_get_server_url);
            }

            SupplyChainPortalUrl = m_buddiProvider.GetBuddiUrlSync("SupplyChainPortal.Url", null).AbsoluteUri;

            if (SupplyChainPortalUrl == null)
            {
                throw new Exception(Deliverables.Gateway.Properties.Resources.Connection_CacheUrs_Failed_to_get_SupplyChain_url);
            }
        }
        
        public string BtsUrl
        {
            get
            {
                return m_btsUrl;
            }
        }

        public string LoggedInUserEmail
        {
            get
            {
                // Returns null when no token is saved; otherwise returns the token's email in
                // lower case.
                return OidcLogin.Instance.SavedToken?.Email.ToLower();
            }
        }

        public bool IsLoggedIn
        {
            get
            {
                return OidcLogin.Instance.IsLoggedIn;
            }
        }
    }
}
