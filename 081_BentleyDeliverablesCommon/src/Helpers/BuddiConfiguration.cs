/*
 * Supplies a region code that is read once from feature configuration and then cached.
 * CurrentRegion reads the RegionCode setting under BuddiRegionCode and parses it as an integer. It
 * falls back to 1 when parsing fails or the lookup throws. Either outcome is stored, so later
 * reads skip the lookup.
 */
using System;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.Common.Helpers
{
    public class BuddiConfiguration
    {
        public BuddiConfiguration(ILogger<BuddiConfiguration> logger)
        {
            m_logger = logger;
        }

        public int CurrentRegion
        {
            get
            {
                // -1 marks the value as not yet fetched, so a stored setting of -1 would repeat
                // the lookup on every read.
                if (m_region == -1)
                {
                    m_logger.LogTrace("Fetching region code from registry");

                    string strRegion;
                    try
                    {
                        strRegion = FeatureConfiguration.RetrieveSetting(Guid.Empty, "BuddiRegionCode", "RegionCode", "1");
                        if (int.TryParse(strRegion, out int retrievedRegion))
                        {
                            return m_region = retrievedRegion;
                        }
                        else
                        {
                            m_logger.LogError("Failed to parse value to int {0}", strRegion);
                        }
                    }
                    catch (Exception e)
                    {
                        m_logger.LogError(e, "Fetching from registry failed");
                    }
                    
                    // Return the default region if retrieval failed or region not properly formatted
                    return m_region = 1;
                }

                return m_region;
            }
        }

        private readonly ILogger m_logger;
        private int m_region = -1;
    }
}
