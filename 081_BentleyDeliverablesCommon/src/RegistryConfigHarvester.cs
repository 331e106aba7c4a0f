using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Reades configuration from the registry.
    /// 
    /// All settings are cached on readout.
    /// </summary>
    ///
    /// <example>
    /// For a featureflag, first a featureFlag is tried read by beloning to a specific project, if that cannot be read, then global setting is read.
    /// thus a global setting can be overruled on a project-level. The general order of preference is:
    ///     HKEY_CURRENT_USER\Software\Bentley\ProjectWise Deliverables Management connector For ProjectWise\Features\enableScaleFactorCheck\Project Guid
    ///     HKEY_CURRENT_USER\Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Features\enableScaleFactorCheck
    ///     HKEY_LOCAL_MACHINE\Software\Bentley\ProjectWise Deliverables Management connector For ProjectWise\Features\enableScaleFactorCheck\Project Guid
    ///     HKEY_LOCAL_MACHINE\Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Features\enableScaleFactorCheck
    /// </example>
    public class RegistryConfigHarvester : IConfigurationHarvester
    {
        private Dictionary<Tuple<Guid, string>, string> m_cachedSettings = new Dictionary<Tuple<Guid, string>, string>();
        private Dictionary<Tuple<Guid, string>, bool> m_cachedToggles = new Dictionary<Tuple<Guid, string>, bool>();

        /// <summary>   Queries if 'feature' should be used in <paramref name="projectGuid"/>. </summary>
        ///
        /// <param name="projectGuid">  The current project. </param>
        /// <param name="feature">          The feature. </param>
        /// <param name="defaultValue">     The type of the default value. </param>
        ///
        /// <returns>   True if turned on, false if not. </returns>
        public bool GetFeatureState(Guid projectGuid, string feature, bool defaultValue)
        {
            if (m_cachedToggles.ContainsKey(new Tuple<Guid, string>(projectGuid, feature)))
            {
                return m_cachedToggles[new Tuple<Guid, string>(projectGuid, feature)];
            }

            bool rv = GetBooleanFromRegistry(feature, true, projectGuid.ToString())
                ?? GetBooleanFromRegistry(feature, false, projectGuid.ToString())
                ?? GetBooleanFromRegistry(feature, true)
                ?? GetBooleanFromRegistry(feature, false)
                ?? defaultValue;

            m_cachedToggles.Add(new Tuple<Guid, string>(projectGuid, feature), rv);

            return rv;
        }

        public string RetrieveSetting(Guid projectGuid, string feature, string settingName, string defaultValue)
        {
            if (m_cachedSettings.ContainsKey(new Tuple<Guid, string>(projectGuid, MergeToKey(feature, settingName))))
            {
                return m_cachedSettings[new Tuple<Guid, string>(projectGuid, MergeToKey(feature, settingName))];
            }

            string registryPath = $@"Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Features\{feature}";
            object rv = GetRegistryValue($@"HKEY_CURRENT_USER\{registryPath}\{projectGuid}\", settingName, null)
                ??
                GetRegistryValue($@"HKEY_LOCAL_MACHINE\{registryPath}\{projectGuid}\", settingName, null)
                ??
                GetRegistryValue($@"HKEY_CURRENT_USER\{registryPath}\", settingName, null)
                ??
                GetRegistryValue($@"HKEY_LOCAL_MACHINE\{registryPath}\", settingName, null)
                ??
                defaultValue;

            m_cachedSettings.Add(new Tuple<Guid, string>(projectGuid, MergeToKey(feature, settingName)), rv?.ToString());

            return rv?.ToString();
        }

        private bool? GetBooleanFromRegistry(string feature, bool currentUserRegistry, string guid = "")
        {
            object onCU = currentUserRegistry ? GetRegistryValue($@"HKEY_CURRENT_USER\Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Features\{feature}\{guid}", "", null) : GetRegistryValue($@"HKEY_LOCAL_MACHINE\Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Features\{feature}\{guid}", "", null);
            var v = onCU?.ToString();

            switch (v)
            {
                case "0":
                    return false;
                case "1":
                    return true;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Gets the registry value, implemented as virtual to be able to be unit tested.
        /// </summary>
        public virtual object GetRegistryValue(string path, string setting, object defaultValue)
        {
            return Registry.GetValue(path, setting, defaultValue);
        }

        private string MergeToKey(string a, string b)
        {
            return $"{a}:;:{b}";
        }
    }
}
