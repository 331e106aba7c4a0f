using System.Configuration;
using System.IdentityModel.Configuration;
using System.Linq;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    internal class CacheConstants
    {
        internal const string CacheInvalidationIntervalSettingKey = "CacheInvalidationIntervalMinutes";
    }

    public class Logging
    {
        public const string Namespace = "pwise.security.sts";
    }

    #region Identity Configuration.
    /// <summary>
    /// An identity configuration that is reading from executing assembly config file.
    /// </summary>
    internal sealed class ExecutingAssemblyIdentityConfiguration : IdentityConfiguration
    {
        internal ExecutingAssemblyIdentityConfiguration(bool loadConfig)
        {
            // NOTE: configSectionGroup name in the configuration file is hardcoded here.
            System.Configuration.Configuration config = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location);
            ConfigFilePath = config.FilePath;
            var iModSTSSection = config.GetSection("system.identityModel") as System.IdentityModel.Configuration.SystemIdentityModelSection;
            if (loadConfig)
            {
                if (iModSTSSection == null) throw new ConfigurationErrorsException("system.identityModel section was not found.");

                // NOTE: We are retrieving the default identity configuration section by not passing any name (default one is "");
                LoadConfiguration(iModSTSSection.IdentityConfigurationElements.GetElement(""));
            }
            else
            {
                LoadConfiguration(null);
            }
            
        }

        public string ConfigFilePath { get; private set; }
    }
    #endregion

}
