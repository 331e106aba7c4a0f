/*
 * Derives the repository name and the root address from the configured gateway URL. Both methods
 * return null when the configuration is disabled. Both throw if GatewayURL is not an absolute URI.
 */
using System;
using System.Linq;
using BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal static class AssetWiseConfigurationExtensions
    {
        internal static string GatewayRepository(this AssetWiseConfiguration settings)
        {
            if (!settings.IsEnabled) return null;
            var url = new Uri(settings.GatewayURL);
            var repo = url.Segments.LastOrDefault();
            return repo?.Replace("/", "");
        }

        internal static string GatewayRootURL(this AssetWiseConfiguration settings)
        {
            if (!settings.IsEnabled) return null;
            var url = new Uri(settings.GatewayURL);
            var rootUrl = string.Format("{0}://{1}", url.Scheme, url.Authority);
            for (var i = 0; i < url.Segments.Length; i++)
            {
                var next = i + 1;
                if (next < url.Segments.Length && string.Compare(url.Segments[next], "Repositories/", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    break;
                }
                rootUrl += url.Segments[i];
            }
            return rootUrl;
        }
    }
}
