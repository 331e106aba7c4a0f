/*
 * Derives two parts of the AssetWise gateway URL: the repository name (its last path segment) and
 * the root URL (the path before the repository part). Both return null when the configuration is
 * disabled.
 */
using System;
using System.Linq;

namespace Bentley.Deliverables.Gateway.Helpers
{
    internal static class AssetWiseConfigurationExtensions
    {
        internal static string GatewayRepository(this BTSTypes.Operations.AssetWiseConfiguration settings)
        {
            if (settings.IsEnabled)
            {
                var uri = new Uri(settings.GatewayURL);
                return uri.Segments.LastOrDefault()?.Replace(@"/", "");
            }
            else
            {
                return null;
            }
        }

        internal static string GatewayRootURL(this BTSTypes.Operations.AssetWiseConfiguration settings)
        {
            if (!(settings.IsEnabled))
            {
                return null;
            }

            var uri = new Uri(settings.GatewayURL);
            var resultUrl = string.Format("{0}://{1}", uri.Scheme, uri.Authority);

            // filter out the Repository part from the URL
            for (int i = 0; i < uri.Segments.Length; i++)
            {
                if (i + 1 < uri.Segments.Length && string.Compare(uri.Segments[i + 1], "Repositories/", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    break;
                }

                resultUrl += uri.Segments[i];
            }

            return resultUrl;
        }
    }
}
