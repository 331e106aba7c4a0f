/*
 * Builds a name-sorted list of name/value pairs from the public properties of a ProjectInfo, using
 * reflection. Indexed properties and any property named in an ignore list are skipped. The default
 * ignore list is read once from a multi-string registry value under HKEY_LOCAL_MACHINE and cached
 * in a static field. Each caller receives a fresh copy, so editing the returned list does not
 * change the cache.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.Recommendation.API.V1;
using Microsoft.Win32;

namespace ConnectProjectsIntegration.Ui.Utils
{
    internal class ProjectProperties : List<ProjectProperty>
    {
        private static string[] s_defaultIgnoreList = null;

        public static List<string> GetDefaultPropertyIgnoreList()
        {
            // The empty array returned on a registry failure is cached too, so the registry is not
            // read again in this process.
            if (null == s_defaultIgnoreList)
            {
                s_defaultIgnoreList = GetPropertyIgnoreListFromRegistry();
            }

            // A new list is returned each time so callers cannot modify the cached array.
            return new List<string>(s_defaultIgnoreList);
        }

        private static string[] GetPropertyIgnoreListFromRegistry()
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(ConnectProjectsIntegration.Ui.Utils.Environment.ConnectProjectsRegistryKeyPath))
            {
                // A missing key is logged as a warning and treated as an empty ignore list.
                if (null == key)
                {
                    Logging.LogWarning(Logging.GetMyNameSpace(typeof(ProjectProperties), "GetPropertyIgnoreListFromRegistry"), "Failed to open CONNECT project properties ignore list registry key.");
                    return new string[] { };
                }

                string keyName = "CONNECTProjectPropertyIgnoreList";
                object value = key.GetValue(keyName);

                // The value must exist and be REG_MULTI_SZ; any other kind is rejected, which
                // keeps the string[] cast below valid.
                if ((null == value) ||
                    (key.GetValueKind(keyName) != RegistryValueKind.MultiString))
                {
                    Logging.LogWarning(Logging.GetMyNameSpace(typeof(ProjectProperties), "GetPropertyIgnoreListFromRegistry"), "Failed to read the CONNECT project properties ignore list from the registry.");
                    return new string[] { };
                }

                return (string[])value;
            }
        }

        public static ProjectProperties Create(ProjectInfo projectInfo, IEnumerable<string> ignoreList)
        {
            ProjectProperties projectProperties = new ProjectProperties();

            // Reflects over the runtime type's public properties, so properties added by a derived
            // type are included.
            PropertyInfo[] properties = projectInfo.GetType().GetProperties();

            foreach (PropertyInfo property in properties)
            {
                // Indexed properties need index arguments for GetValue, so they are logged and
                // skipped.
                if (property.GetIndexParameters().Length > 0)
                {
                    Logging.LogWarning(Logging.GetMyNameSpace(typeof(ProjectProperties), "Create"), "IProjectInfo for CONNECT project {0} contains indexed properties.", projectInfo.ID);
                }
                else if ((null == ignoreList) ||
                         (!ignoreList.Contains(property.Name)))
                {
                    // A null ignore list keeps every property; otherwise a name is skipped only on
                    // an exact, case-sensitive match.
                    projectProperties.Add(new ProjectProperty(property.Name, property.GetValue(projectInfo)));
                }
            }

            // Sorts by name with the default culture-sensitive comparison; for example ID, Name
            // and Description end up as Description, ID, Name.
            projectProperties.Sort((propertyA, propertyB) =>
            {
                return string.Compare(propertyA.Name, propertyB.Name);
            });

            return projectProperties;
        }

        /// <summary>
        /// The constructor is private, so instances come only from Create.
        /// </summary>
        private ProjectProperties()
        {
        }
    }
}
