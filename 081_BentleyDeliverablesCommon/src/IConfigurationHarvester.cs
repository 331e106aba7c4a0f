using System;
using System.Linq;

namespace Bentley.Deliverables.Common
{
    public interface IConfigurationHarvester
    {
        /// <summary>
        ///     Gets setting for a feature.
        /// </summary>
        /// <param name="projectGuid">Project guid, if there's any, used to query macro registry.</param>
        /// <param name="feature">Feature to query.</param>
        /// <param name="defaultValue">Value that will be used if no setting found.</param>
        /// <returns>The value of feature setting, <paramref name="defaultValue" /> if nothing found.</returns>
        bool GetFeatureState(Guid projectGuid, string feature, bool defaultValue);

        /// <summary>
        ///     Gets a setting from given namespace.
        /// </summary>
        /// <param name="projectGuid">Project guid, if there's any, used to query macro registry.</param>
        /// <param name="feature">Feature to query.</param>
        /// <param name="settingName">Name of setting.</param>
        /// <param name="defaultValue">Value that will be used if no setting found.</param>
        /// <returns>The value of the feature setting, <paramref name="defaultValue" /> if nothing found.</returns>
        string RetrieveSetting(Guid projectGuid, string feature, string settingName, string defaultValue);
    }
}
