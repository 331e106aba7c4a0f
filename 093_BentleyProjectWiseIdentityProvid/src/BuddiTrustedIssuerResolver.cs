/*
 * Builds a trusted-issuer record for token validation from URLs that a configured BUDDI service
 * returns for a configured region. TryResolveTrustedIssuerThroughBuddi drives the flow: it reads
 * the service address and region code from app settings and asks the service for three required
 * URLs and one optional URL. It then fetches signing certificates from the federation metadata
 * URL, using the certificate settings of the host's identity configuration, and assembles an
 * ImsTrustedIssuer with claim mappings. The lookup helpers signal failure with null or -1, and the
 * top-level method turns any failure, exceptions included, into a logged error and a null result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Configuration;
using System.IdentityModel.Configuration;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography.X509Certificates;
using System.Security.Policy;
using System.ServiceModel.Security;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Resolves trust between apps configured to utilize BUDDI, and the related Security Token Service (STS).
    /// </summary>
    public class BuddiTrustedIssuerResolver
    {
        #region Fields

        /// <summary>
        /// Timeout from the BuddiRequestTimeout setting, fixed at construction. It is passed to the
        /// metadata retriever and copied into the issuer, while the individual BUDDI requests read
        /// the setting again on each call.
        /// </summary>
        private readonly int m_buddiTimeoutValue;

        #endregion
        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public BuddiTrustedIssuerResolver()
        {
            string timeoutValueString = ConfigurationHelper.TryGetAppSettingValue("BuddiRequestTimeout");
            // int.TryParse sets the field to 0 when parsing fails, so the assignment below is what
            // restores the default. An empty setting or non-numeric text such as 10s both end up
            // as 10000.
            if (string.IsNullOrEmpty(timeoutValueString) || !int.TryParse(timeoutValueString, out m_buddiTimeoutValue))
                m_buddiTimeoutValue = 10000;
        }

        #endregion
        #region Public methods

        /// <summary>
        /// Try to resolve trust with Security Token Service (STS) via BUDDI.
        /// </summary>
        /// <returns></returns>
        public ITrustedIssuer TryResolveTrustedIssuerThroughBuddi()
        {
            // Any exception thrown below lands in the catch and yields null. That includes
            // configuration reads, the metadata fetch and the lazily enumerated claim mappings.
            // Callers therefore get either a fully built issuer or null.
            try
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Attempting to resolve trusted issuer through BUDDI service.");
                var buddiUri = TryGetBuddiUri();
                if (null == buddiUri)
                {
                    Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Could not get BUDDI service URL.");
                    return null;
                }
                var buddiRegionCode = TryGetBuddiRegion();
                // -1 is the sentinel from TryGetBuddiRegion, so a setting configured as -1 is also
                // treated as missing.
                if (-1 == buddiRegionCode)
                {
                    Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Could not get BUDDI region.");
                    return null;
                }
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, $"Will attempt to resolve trusted issuer through: {buddiUri}, for region code: {buddiRegionCode}.");
                // Each lookup is a separate HTTP request. The first three are required, and a null
                // from any of them stops resolution before later requests are made.
                var activeStsUrl = TryGetUrlFromBuddi(buddiUri, buddiRegionCode, "ActiveSTSAuthServiceUrl");
                if (activeStsUrl == null)
                {
                    Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Could not get active STS auth service URL.");
                    return null;
                }
                var federationMetadataUrl = TryGetUrlFromBuddi(buddiUri, buddiRegionCode, "IMS.FederationMetadata.Url");
                if (federationMetadataUrl == null)
                {
                    Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Could not get Federated Metadata URL.");
                    return null;
                }
                var rpUrl = TryGetUrlFromBuddi(buddiUri, buddiRegionCode, "IMSProfile.RP");
                if (rpUrl == null)
                {
                    Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Could not get IMS Relying Party URL.");
                    return null;
                }
                // A missing search service URL is tolerated and becomes a null SearchApiUrl on the
                // issuer.
                var searchServiceUrl = TryGetUrlFromBuddi(buddiUri, buddiRegionCode, "IMS.SearchService.URL");//will be null if not set in BUDDI - that's okay
                if (searchServiceUrl == null)
                    Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Searched service url was null.");

                // At least for version 4.5, certificate validation at intialization is not configurable. 
                // We need to use certificate validation in app.config system.identityModel section, 
                // so that the IdentityModel does construct this with given configurations. 
                X509CertificateValidationMode certValidationMode = IdentityConfiguration.DefaultCertificateValidationMode;
                X509RevocationMode revocationMode = IdentityConfiguration.DefaultRevocationMode;
                StoreLocation trustedStoreLocation = IdentityConfiguration.DefaultTrustedStoreLocation;

                // get the system.identityModel configuration from the assembly host
                var config = ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location);
                // OpenExeConfiguration with a path opens that path with .config appended, so these
                // settings come from this assembly's own config file. The as-cast leaves section
                // null when the section is absent, which keeps the framework defaults read above.
                var section = config.GetSection("system.identityModel") as SystemIdentityModelSection;

                if (section != null)
                {
                    // Get the default identity configuration and read the custom configuration if it exists
                    IdentityConfigurationElement elem = section.IdentityConfigurationElements.GetElement(string.Empty);
                    
                    if (elem != null)
                    {
                        certValidationMode = elem.CertificateValidation.CertificateValidationMode;
                        revocationMode = elem.CertificateValidation.RevocationMode;
                        trustedStoreLocation = elem.CertificateValidation.TrustedStoreLocation;
                    }
                }

                // The retriever gets the same certificate validation, revocation and trusted store
                // settings that the identity configuration would apply, plus the constructor
                // timeout.
                var metadataRetriever = new FederationMetadataRetriever(
                    federationMetadataUrl.Value, m_buddiTimeoutValue, certValidationMode, revocationMode, trustedStoreLocation);

                X509Certificate2Collection signingCertificates = metadataRetriever.GetSigningCertificates();

                // An empty collection is treated as failure, because without a certificate there
                // is no thumbprint to put on the issuer.
                if (signingCertificates.Count == 0)
                {
                    Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Could not get signing certificates for trusted issuer.");
                    return null;
                }

                // Only the first signing certificate's thumbprint is recorded. If the metadata
                // lists several certificates, the others are not carried into the issuer.
                var thumbprint = signingCertificates[0].Thumbprint;
                var imsTrustedIssuer = new ImsTrustedIssuer
                {
                    ActiveStsUrl = activeStsUrl.Value,
                    FederationMetadataLocation = federationMetadataUrl.Value,
                    IssuerName = rpUrl.Value,
                    LastMetadataAccess = DateTime.MaxValue, //never update this way
                    SearchApiUrl = searchServiceUrl == null ? null : searchServiceUrl.Value,
                    Timeout = m_buddiTimeoutValue,
                    UpdateFrequency = TimeSpan.Zero, //never update this way
                    ProviderType = "Bentley IMS",
                    Thumbprint = thumbprint
                };

                // GetImsClaimMappings is an iterator, so its configuration read happens here
                // during enumeration, still inside the try.
                foreach (var imsClaimMapping in GetImsClaimMappings())
                {
                    imsTrustedIssuer.AddClaimMapping(imsClaimMapping);
                }

                return imsTrustedIssuer;
            }
            catch (Exception ex)
            {
                Log.Error<BuddiTrustedIssuerResolver>("pwise.security.sts", this, $"Failed to resolve trusted issuer through buddi. Ex: {ex}");
                return null;
            }
        }

        #endregion
        #region Private methods

        /// <summary>
        /// Returns null unless the service answered and reported exactly one result, so a
        /// ResultCount of 0 or of 2 both count as unresolved. If ResultInfo is absent from the
        /// JSON, the property access throws and the exception reaches the catch in
        /// TryResolveTrustedIssuerThroughBuddi.
        /// </summary>
        private Url TryGetUrlFromBuddi(Uri buddiUri, int buddiRegionCode, string nameToResolve)
        {
            var buddiResponse = TryGetResultFromBuddi(buddiUri, buddiRegionCode, nameToResolve);
            if (buddiResponse == null)
                return null;
            if (1 != buddiResponse.ResultInfo.ResultCount)
                return null;
            return new Url(buddiResponse.Result.Url);
        }

        private BuddiApiResponse TryGetResultFromBuddi(Uri buddiUri, int buddiRegionCode, string nameToResolve)
        {
            // For example, nameToResolve IMSProfile.RP with region 102 gives
            // WebService/GetUrl?url=IMSProfile.RP&region=102, which is then resolved relative to
            // buddiUri.
            var buddiQuery = $"WebService/GetUrl?url={nameToResolve}&region={buddiRegionCode}";

            // get the custom BUDDI timeout settings here 

            string configTimeout = ConfigurationHelper.TryGetAppSettingValue("BuddiRequestTimeout");

            int timeout;
            // Same parsing rule as the constructor. HttpWebRequest.Timeout is in milliseconds, so
            // the 10000 default allows ten seconds per request.
            if (string.IsNullOrEmpty(configTimeout) || !int.TryParse(configTimeout, out timeout))
            {
                timeout = 10000;
            }

            // Relative URI resolution keeps the base path only up to its last slash. A BuddiUrl
            // ending in a slash keeps its final path segment, while one without a trailing slash
            // has that segment replaced by WebService.
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(new Uri(buddiUri, buddiQuery));
            httpWebRequest.Method = "GET";
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Timeout = timeout;

            try
            {
                // GetResponse throws WebException on timeouts and non-success HTTP statuses. Those
                // errors and deserialization errors are logged only at debug level and reported as
                // null, and the caller logs the error.
                using (WebResponse buddiWebResponse = httpWebRequest.GetResponse())
                using (Stream buddiResponseStream = buddiWebResponse.GetResponseStream())
                    return DeserializeResponse(buddiResponseStream);
            }
            catch (Exception ex)
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, $"Failed to get deserialized response from buddi. Ex: {ex}");
                return null;
            }
        }

        /// <summary>
        /// DataContractJsonSerializer matches JSON keys to the DataMember names on BuddiApiResponse
        /// and its nested types. The as-cast yields null for any other object.
        /// </summary>
        private static BuddiApiResponse DeserializeResponse(Stream response)
        {
            if (response == null)
            {
                Log.Debug("pwise.security.sts", typeof(BuddiTrustedIssuerResolver), "Response stream is null.");
                return null;
            }
            var buddiResponseSerializer = new DataContractJsonSerializer(typeof(BuddiApiResponse));
            return buddiResponseSerializer.ReadObject(response) as BuddiApiResponse;
        }

        /// <summary>
        /// Accepts only an absolute http or https URI from the BuddiUrl setting. An empty setting,
        /// a relative path or another scheme such as ftp returns null.
        /// </summary>
        private Uri TryGetBuddiUri()
        {
            var configuredBuddiUrl = ConfigurationHelper.TryGetAppSettingValue("BuddiUrl");
            if (string.IsNullOrEmpty(configuredBuddiUrl))
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Can't construct buddi url. Url setting not set.");
                return null;
            }
            Uri resultUri;
            if (!Uri.TryCreate(configuredBuddiUrl, UriKind.Absolute, out resultUri))
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Can't construct buddi url. Set setting is not a valid uri.");
                return null;
            }
            if (resultUri.Scheme != Uri.UriSchemeHttp && resultUri.Scheme != Uri.UriSchemeHttps)
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Can't construct buddi url. Set setting is not a valid url.");
                return null;
            }
            return resultUri;
        }

        /// <summary>
        /// A non-null configured collection replaces the defaults entirely, so an empty configured
        /// list yields no mappings at all. Only a null result falls back to the eight built-in
        /// mappings.
        /// </summary>
        private IEnumerable<IClaimMapping> GetImsClaimMappings()
        {
            var configuredClaimMappings = ConfigurationHelper.GetBuddiImsClaimMappings();
            if (configuredClaimMappings != null)
            {
                foreach (var configuredClaimMapping in configuredClaimMappings)
                    yield return configuredClaimMapping;
            }
            // Set Hardcoded ClaimMappings for Name, NameId, Email, FirstName, LastName, OrganizationName, OrganizationId and Group
            else
            {
                yield return new ImsClaimMapping("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/name", "Name", "Email");
                yield return new ImsClaimMapping("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier", "NameId", "UserId");
                yield return new ImsClaimMapping("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress", "Email", "Email");
                yield return new ImsClaimMapping("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/givenname", "GivenName", "FirstName");
                yield return new ImsClaimMapping("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/surname", "Surname", "LastName");
                yield return new ImsClaimMapping("http://schemas.bentley.com/ws/2011/03/identity/claims/organization", "Organization", "OrganizationName");
                yield return new ImsClaimMapping("http://schemas.bentley.com/ws/2011/03/identity/claims/organizationid", "OrganizationId", "OrganizationId");
                yield return new ImsClaimMapping("http://schemas.teststs.com/ws/2011/03/identity/claims/group", "Group", "Group");
            }
        }

        /// <summary>
        /// Reads BuddiRegionCode as an integer. An empty or non-numeric value returns the -1
        /// sentinel that TryResolveTrustedIssuerThroughBuddi checks for.
        /// </summary>
        private int TryGetBuddiRegion()
        {
            var configuredRegion = ConfigurationHelper.TryGetAppSettingValue("BuddiRegionCode");
            if (string.IsNullOrEmpty(configuredRegion))
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Buddi region code setting not set.");
                return -1;
            }
            int regionCode;
            if (!int.TryParse(configuredRegion, out regionCode))
            {
                Log.Debug<BuddiTrustedIssuerResolver>("pwise.security.sts", this, "Configured buddi region code is not valid.");
                return -1;
            }
            return regionCode;
        }

        #endregion
    }
}
