/*
 * Internal string constants: the names of settings and URL keys, plus a relative query template
 * with URL and region placeholders.
 */
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    internal static class BuddiConstants
    {
        internal const string ImsSearchServiceUrl = "IMS.SearchService.URL";
        internal const string ImsActiveStsAuthServiceUrl = "ActiveSTSAuthServiceUrl";
        internal const string ImsFederationMetadataUrl = "IMS.FederationMetadata.Url";
        internal const string ImsRelyingPartyUrl = "IMSProfile.RP";
        internal const string RegionCodeSettingKey = "BuddiRegionCode";
        internal const string UrlSettingKey = "BuddiUrl";
        internal const string DisableResolveSettingKey = "DisableBuddiResolve";
        internal const string RequestTimeoutSettingKey = "BuddiRequestTimeout";
        /// <summary>
        /// A composite format string where {0} takes the URL and {1} the region, so url "a" and
        /// region "b" give WebService/GetUrl?url=a&amp;region=b.
        /// </summary>
        internal const string BuddiUriQueryFormat = "WebService/GetUrl?url={0}&region={1}";
    }
}
