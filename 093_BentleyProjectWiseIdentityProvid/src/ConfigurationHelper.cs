using Bentley.ProjectWise.Logging.Managed;
using System.Collections.Generic;
using System.Configuration;
using System.IdentityModel.Configuration;
using System.Reflection;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Provides configuration related methods.
    /// </summary>
    public class ConfigurationHelper
    {
        /// <summary>
        /// Gets the identity configuration for executing assembly.
        /// </summary>
        /// <param name="configFilePath">The config file path for executing assembly bridge config.</param>
        /// <returns>Executing assembly configuration.</returns>
        public static IdentityConfiguration GetIdentityConfiguration(out string configFilePath)
        {
            // The following call is an optimization. We cache the final result of the identity configuration because it requires
            //  a reflection search of our assemblies to find all our classes that implement ISecurityTokenServiceConfiguration.
            //  This search is slow.
            ExecutingAssemblyIdentityConfiguration executingAssemblyIdentityConfiguration = IdentityProviderConfigurationCache.GetCachedConfig();
            if (executingAssemblyIdentityConfiguration != null)
            {
                if (!executingAssemblyIdentityConfiguration.IsInitialized)
                {
                    executingAssemblyIdentityConfiguration.Initialize();
                }

                configFilePath = executingAssemblyIdentityConfiguration.ConfigFilePath;
                return executingAssemblyIdentityConfiguration;
            }
            else
            {
                ExecutingAssemblyIdentityConfiguration temporaryAsmConfig = new ExecutingAssemblyIdentityConfiguration(true);
                configFilePath = temporaryAsmConfig.ConfigFilePath;
                if (!temporaryAsmConfig.IsInitialized)
                {
                    temporaryAsmConfig.Initialize();
                }

                IdentityProviderConfigurationCache.SetCachedConfig(temporaryAsmConfig);
                return temporaryAsmConfig;
            }
        }

        /// <summary>
        /// Checks if buddi claim mappings and web.config are taken into account for provisioning.
        /// </summary>
        /// <returns>Flag indicating enablement of buddi.</returns>
        public static bool IsBuddiEnabled()
        {
            bool buddiEnabled;
            try
            {
                buddiEnabled = !bool.Parse(TryGetAppSettingValue("DisableBuddiResolve"));
            }
            catch
            {
                buddiEnabled = true;
            }

            return buddiEnabled;
        }

        /// <summary>
        /// Gets app setting value from web.config. If retrieving value is not successful null is returned.
        /// </summary>
        /// <param name="settingName">Key in app settings.</param>
        /// <returns>Value of the setting or null.</returns>
        public static string TryGetAppSettingValue(string settingName)
        {
            try
            {
                Configuration config = ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location);
                AppSettingsSection appSettings = config.GetSection("appSettings") as AppSettingsSection;
                KeyValueConfigurationElement setting = appSettings.Settings[settingName];
                return setting != null ? setting.Value : null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Retrieves the Buddi claim mapping key and the Buddi search result field from buddi config file if it is enabled.
        /// </summary>
        /// <returns>List of ims claim mappings.</returns>
        public static IEnumerable<ImsClaimMapping> GetBuddiImsClaimMappings()
        {
            Configuration config = ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location);
            BuddiClaimMappings claimMappingSection = config.GetSection("BuddiClaimMappingsSection") as BuddiClaimMappings;

            return claimMappingSection == null ? null : claimMappingSection.ImsClaimMappings;
        }

        /// <summary>
        /// Returns an instance of <see cref="System.Configuration.Configuration"/> that represents the configation of the assembly which is calling this function.
        /// </summary>
        /// <remarks>This is useful for identity libraries such as the certificate updater where we can't access properties on any class that implements ITrustedIssuer.</remarks>
        /// <returns>Instance of <see cref="Configuration"/>.</returns>
        public static Configuration GetManagedConfiguration()
        {
            return ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// Gets the identity configuration for executing assembly.
        /// </summary>
        /// <returns>Executing assembly configuration.</returns>
        public static IdentityConfiguration GetIdentityConfiguration()
        {
            string configFilePath;
            return GetIdentityConfiguration(out configFilePath);
        }
    }
}
