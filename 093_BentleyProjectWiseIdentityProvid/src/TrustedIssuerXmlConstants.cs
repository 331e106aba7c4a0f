using System;
using System.Linq;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines constants for use when reading XML from configuration files.
    /// </summary>
    public static class TrustedIssuerXmlConstants
    {
        /// <summary>
        /// Gets the name of the name XML attribute.
        /// </summary>
        public const string Name = "name";

        /// <summary>
        /// Gets the name of the thumbprint XML attribute.
        /// </summary>
        public const string Thumbprint = "thumbprint";

        /// <summary>
        /// Gets the name of the federation metadata location XML attribute.
        /// </summary>
        public const string FederationMetadataLocation = "federationMetadataLocation";

        /// <summary>
        /// Gets the name of the request timeout XML attribute.
        /// </summary>
        public const string RequestTimeout = "requestTimeout";

        /// <summary>
        /// Gets the name of the retry metadata update attribute.
        /// </summary>
        public const string RetryMetadataUpdateAfter = "retryMetadataUpdateAfter";

        /// <summary>
        /// Gets the name of the last metadata access time attribute.
        /// </summary>
        public const string LastMetadataAccessTime = "lastMetadataAccessTime";

        /// <summary>
        /// the last metadata access time format
        /// </summary>
        public const string LastMetadataAccessTimeFormat = "yyyyMMddHHmmssfff";

        /// <summary>
        /// Gets the name of the trusted issuer element.
        /// </summary>
        public const string TrustedIssuer = "trustedIssuer";

        /// <summary>
        /// Gets the trusted issuers XPath expression.
        /// </summary>
        public const string TrustedIssuersXpath = "//configuration/system.identityModel/identityConfiguration/issuerNameRegistry/trustedIssuers";

        /// <summary>
        /// Gets the name of the search API URL attribute.
        /// </summary>
        public const string SearchApiUrl = "searchApiUrl";

        /// <summary>
        /// Gets the name of the claim mappings element.
        /// </summary>
        public const string ClaimMappings = "ClaimMappings";

        /// <summary>
        /// Gets the name of the key element.
        /// </summary>
        public const string Key = "key";

        /// <summary>
        /// Gets the name of the URI attribute.
        /// </summary>
        public const string Uri = "uri";

        /// <summary>
        /// name of the issuer attribute
        /// </summary>
        public const string Issuer = "Issuer";

        /// <summary>
        /// name of the attribute containing trusted issuers
        /// </summary>
        public const string TrustedIssuers = "trustedIssuers";

        /// <summary>
        /// the name of the attribute containing the field name in the Search result
        /// </summary>
        public const string SearchResultField = "searchResultField";

        /// <summary>
        /// the eam of the attribute containing the provider type
        /// </summary>
        public const string ProviderType = "providerType";

        /// <summary>
        /// Name of the default realm xml attribute.
        /// </summary>
        public const string DefaultRealm = "DefaultRealm";
        
        /// <summary>
        /// The name of the active STS URL attribute.
        /// </summary>
        public const string ActiveStsUrl = "activeStsUrl";

    }
}
