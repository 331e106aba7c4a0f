/*
 * Names the XML elements and attributes that are read when configuring trusted issuers: metadata
 * location, timeouts, search API URL, claim mappings and provider type.
 */
namespace Bentley
{
	public struct TrustedIssuerXmlConstants
	{
		public const string Name = "name";
		public const string Thumbprint = "thumbprint";
		public const string FederationMetadataLocation = "federationMetadataLocation";
		public const string RequestTimeout = "requestTimeout";
		public const string RetryMetadataUpdateAfter = "retryMetadataUpdateAfter";
		public const string LastMetadataAccessTime = "lastMetadataAccessTime";
		/// <summary>
		/// This is a DateTime format string giving 17 digits, from the four-digit year down to
		/// milliseconds.
		/// </summary>
		public const string LastMetadataAccessTimeFormat = "yyyyMMddHHmmssfff";
		public const string TrustedIssuer = "trustedIssuer";
		/// <summary>
		/// This is an absolute XPath to the trustedIssuers node under the issuer name registry.
		/// </summary>
		public const string TrustedIssuersXpath = "//configuration/system.identityModel/identityConfiguration/issuerNameRegistry/trustedIssuers";

		public const string SearchApiUrl = "searchApiUrl";
		public const string ClaimMappings = "ClaimMappings";

		public const string Key = "key";
		public const string Uri = "uri";
		public const string Issuer = "Issuer";

		public const string TrustedIssuers = "trustedIssuers";
		public const string SearchResultField = "searchResultField";
		public const string ProviderType = "providerType";
		public const string DefaultRealm = "DefaultRealm";
		public const string ActiveStsUrl = "activeStsUrl";
	  
		
	}
}
