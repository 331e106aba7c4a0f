/*
 * Builds a sorted list of name/value pairs from a CONNECT project info object by reflection,
 * leaving out properties named in an ignore list. The default ignore list is read once from a
 * multi-string registry value and cached, and callers receive a copy of it. The constructor is
 * private, so Create is the only way to get an instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;

using Bentley.Connect.Client.API.V1.Interface;
using Bentley.ProjectWise.Logging.Managed;


namespace Bentley.ProjectWise.ConnectIntegration.Utils
{
    internal class ProjectProperties : List<ProjectProperty>
    {
        private static IEnumerable<string> s_defaultIgnoreList = null;

        public static List<string> GetDefaultPropertyIgnoreList()
        {
            if (null == s_defaultIgnoreList)
            {
                s_defaultIgnoreList = GetPropertyIgnoreListFromRegistry();
            }

            // A fresh copy is returned so a caller can add or remove names without altering the
            // cached list. A failed registry read caches an empty array, so the read is not
            // retried.
            return new List<string>(s_defaultIgnoreList);
        }

        private static string[] GetPropertyIgnoreListFromRegistry()
        {
            using (var ignoreListRegKey = Registry.LocalMachine.OpenSubKey(Environment.ConnectIntegrationRegistryKeyPath))
            {
                if (ignoreListRegKey == null)
                {
                    Log.Warning(SourceConfig.LoggingCategory, typeof(ProjectProperties), "Failed to open CONNECT project properties ignore list registry key.");
                    return new string[0];
                }

                string valueName = "CONNECTProjectPropertyIgnoreList";
                object regValue = ignoreListRegKey.GetValue(valueName);
                // Only a multi-string value is accepted, which the registry API returns as
                // string[]. Any other kind would fail the cast below, so it is rejected here.
                if(regValue == null || ignoreListRegKey.GetValueKind(valueName) != RegistryValueKind.MultiString)
                {

                    Log.Warning(SourceConfig.LoggingCategory, typeof(ProjectProperties), "Failed to read the CONNECT project properties ignore list from the registry.");
                    return new string[0];
                }
                return (string[])regValue;
            }
        }

        public static ProjectProperties Create(IProjectInfo projectInfo, IEnumerable<string> ignoreList)
        {
            var projProps = new ProjectProperties();
            // GetProperties without binding flags lists the public instance and static properties
            // of the runtime type, which may include members not declared on IProjectInfo. A null
            // projectInfo throws here.
            var propertyInfos = projectInfo.GetType().GetProperties();
            foreach (var property in propertyInfos)
            {
                if (property.GetIndexParameters().Length != 0)
                {
                    Log.Warning(SourceConfig.LoggingCategory, typeof(ProjectProperties), $"IProjectInfo for CONNECT project {projectInfo.Id} contains indexed properties.");
                    continue;
                }
                // Matching ignores case, so an ignore entry of id skips a property named Id.
                if (ignoreList != null && ignoreList.Contains(property.Name, StringComparer.CurrentCultureIgnoreCase))
                {
                    continue;
                }

                projProps.Add(new ProjectProperty(property.Name, property.GetValue(projectInfo)));
            }

            // string.Compare is culture-sensitive, so the order follows the current culture rather
            // than ordinal code points.
            projProps.Sort((ProjectProperty propertyA, ProjectProperty propertyB) => { return string.Compare(propertyA.Name, propertyB.Name); });
            return projProps;
        }

        private ProjectProperties() { }
    }

    public class ProjectProperty
    {
        public ProjectProperty(string name, object value)
        {
            // Only the name is required; a null property value is stored as it is.
            if (null == name)
            {
                Log.Error(SourceConfig.LoggingCategory, this, "Invalid parameter 'name' passed to function.");
                throw new ArgumentNullException("name");
            }
            Name = name;
            Value = value;
        }

        public string Name { get; private set; }
        public object Value { get; private set; }
    }
}
