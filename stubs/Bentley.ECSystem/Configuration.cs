// Stand-in for the configuration of the maker's EC framework host (not served): the host's configuration file, an XML
// document named by $EC_CONFIGURATION (root element holding the plug-ins' nodes and <appSettings><add key= value=/>),
// and the folder it lies in, against which relative paths resolve.
using System;
using System.IO;
using System.Xml;

namespace Bentley.ECSystem.Configuration
{
    public static class ConfigurationRoot
    {
        private static XmlDocument Document
        {
            get
            {
                string path = Environment.GetEnvironmentVariable("EC_CONFIGURATION");
                if (string.IsNullOrEmpty(path) || !File.Exists(path))
                    return null;
                XmlDocument document = new XmlDocument();
                document.Load(path);
                return document;
            }
        }

        /// <summary>The node at a path below the root element, null where there is none.</summary>
        public static XmlNode SelectNode(string path) => Document?.DocumentElement.SelectSingleNode(path);

        /// <summary>A path relative to the configuration file's folder made absolute.</summary>
        public static string ResolvePath(string path)
        {
            string configuration = Environment.GetEnvironmentVariable("EC_CONFIGURATION");
            if (Path.IsPathRooted(path) || string.IsNullOrEmpty(configuration))
                return path;
            return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(configuration)), path));
        }

        /// <summary>An application setting, null where it is not set.</summary>
        public static string GetAppSetting(string key)
        {
            XmlElement setting = SelectNode("appSettings/add[@key='" + key + "']") as XmlElement;
            return setting?.GetAttribute("value");
        }
    }
}
