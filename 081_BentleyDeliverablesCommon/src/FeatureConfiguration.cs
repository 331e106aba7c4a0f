using System;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// A static helperclass for handling feature flags. Usage is to define a <see cref="IConfigurationHarvester"/> implementation
    /// and register that in this helperclass, and the use <see cref="IsTurnedOn(Guid, string, bool)"/> and  
    /// <see cref="RetrieveSetting(Guid, string, string, string)"/> overloads.
    /// 
    /// Default implementation gets the information from the registry.
    ///
    /// A was to easily get transparent configuration from external sources. For instance, a project wanting to turn off all scalefactor
    /// checking would implement a <see cref="IConfigurationHarvester"/> reading a configuration file on a newtork drive containing a 
    /// list of projects where the feature is turned off.
    /// </summary>
    ///
    /// <seealso cref="IConfigurationHarvester"/>
    public static class FeatureConfiguration
    {
        private static IConfigurationHarvester s_configurationHarvester = new RegistryConfigHarvester();

        /// <summary>
        /// Register harvester to use.
        /// </summary>
        ///
        /// <param name="configurationHarvester">   The configuration harvester. </param>
        public static void Register(IConfigurationHarvester configurationHarvester)
        {
            s_configurationHarvester = configurationHarvester;
        }

        /// <summary>
        /// Query if 'feature' should be used in <paramref name="project"/>.
        /// </summary>
        ///
        /// <param name="project">          The current project. </param>
        /// <param name="feature">          The feature. </param>
        /// <param name="defaultValue">     True if it is. </param>
        ///
        /// <returns>
        /// True if turned on, false if not.
        /// </returns>
        public static bool IsTurnedOn(Guid project, string feature, bool defaultValue)
        {
            return s_configurationHarvester.GetFeatureState(project, feature, defaultValue);
        }

        /// <summary>
        /// Retrieves a setting for the given <paramref name="feature"/> in <paramref name="project"/>.
        /// </summary>
        ///
        /// <param name="project">      The current project. </param>
        /// <param name="feature">      The feature. </param>
        /// <param name="settingName">  Name of the setting. </param>
        /// <param name="defaultValue"> The default value. </param>
        ///
        /// <returns>
        /// The setting value, or default value if setting was not found.
        /// </returns>
        public static string RetrieveSetting(Guid project, string feature, string settingName, string defaultValue)
        {
            return s_configurationHarvester.RetrieveSetting(project, feature, settingName, defaultValue);
        }
    }
}
