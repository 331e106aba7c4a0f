/*
 * Resolves service base URLs by key, optionally for a region, with an awaitable and a blocking
 * variant, plus dedicated getters that each return the URL of one named service.
 */
using System;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IBuddiUrlProvider
    {
        /// <summary>
        /// buddiRegion is optional; leaving it null lets the implementation choose the region.
        /// </summary>
        Task<Uri> GetBuddiUrl(string buddiKey, int? buddiRegion = null);

        /// <summary>
        /// Blocking counterpart of GetBuddiUrl with the same parameters, for callers that cannot
        /// await.
        /// </summary>
        Uri GetBuddiUrlSync(string buddiKey, int? buddiRegion = null);

        void ClearCache();

        Task<Uri> GetImsUrl();

        Task<Uri> GetPortalUrl();

        Task<Uri> GetConnectedContextUrl();

        Task<Uri> GetRBACUrl();

        Task<Uri> GetImsSearchUrl();

        Task<Uri> GetNotificationsUrl();

        Task<Uri> GetAgreementServiceUrl();

        Task<Uri> GetAgreementPortalUrl();

        Task<Uri> GetIModelHubUrl();

        Task<Uri> GetProductSettingsServiceUrl();

        Task<Uri> GetComponentCenterServiceUrl();

        Task<Uri> GetIMSActiveSTSUrl();

        Task<Uri> GetIMSFederationMetadataUrl();

        Task<Uri> GetIMSActiveSTSDelegationServiceUrl();

        Task<Uri> GetRepositoryFederationServiceUrl();

        Task<Uri> GetUsageLoggingServicesRP();
    }
}
