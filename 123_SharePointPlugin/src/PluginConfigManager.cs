namespace SharePointPlugin
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;

    /// <summary>
    /// The plug-in's settings, as the host hands them to Initialize: each key names a field below (case aside);
    /// list fields take comma-separated values. The column fields hold the internal names of the SharePoint
    /// columns that the plug-in reads.
    /// </summary>
    internal static class PluginConfigManager
    {
        // The site and its mapping list
        public static string siteUrl;
        public static string domainUrl;
        public static string sharePointListName;
        public static string libraryType = LibraryTypes.AssetLibrary.ToString();
        public static string pluginOrgName;
        public static string orgData;
        public static string orgSocialChannelName;

        // Columns
        public static string title = "Title";
        public static string fileLeafRef = "FileLeafRef";
        public static string fileDirectory = "FileDirRef";
        public static string relativeUrl = "FileRef";
        public static string uniqueId = "UniqueId";
        public static string parentUniqueId = "ParentUniqueId";
        public static string fileType = "File_x0020_Type";
        public static string serverRedirectUrl = "ServerRedirectedEmbedUrl";
        public static string sortOrder = "SortOrder";
        public static string moduleDescription = "ModuleDescription";
        public static string assetLibrary = "AssetLibrary";
        public static string bentley_Product = "Bentley_Product";
        public static string fieldProductId = "ProductId";
        public static string generation = "Generation";
        public static string releaseLabel = "ReleaseLabel";
        public static string keywords = "Keywords";
        public static string created = "Created";

        // File types shown in the document viewer and in the video player
        public static List<string> SharePointSupportedDoc = new List<string> { "pdf", "docx", "pptx", "xlsx" };
        public static List<string> SharePointSupportedVideo = new List<string> { "mp4", "wmv" };

        // Yammer: the address that the plug-in's requests to Yammer go to (default Yammer's own)
        public static string yammerUrl = "https://www.yammer.com";
        public static string yammerClientID;
        public static string yammerRedirectUrl;
        public static string yammerFileID;
        public static string groupId;
        public static string accessToken;

        public static void initConfigData(List<KeyValuePair<string, string>> pluginConfigurations)
        {
            foreach (KeyValuePair<string, string> setting in pluginConfigurations ?? new List<KeyValuePair<string, string>>())
            {
                FieldInfo field = typeof(PluginConfigManager).GetField(setting.Key ?? string.Empty,
                    BindingFlags.Static | BindingFlags.Public | BindingFlags.IgnoreCase);
                if (field == null)
                    continue;
                if (field.FieldType == typeof(string))
                    field.SetValue(null, setting.Value);
                else
                    field.SetValue(null, (setting.Value ?? string.Empty).Split(',').Select(v => v.Trim()).Where(v => v.Length > 0).ToList());
            }

            // Server-relative URLs are joined to the site's scheme and host, unless a domainUrl is given.
            bool domainGiven = pluginConfigurations != null && pluginConfigurations.Any(s => string.Equals(s.Key, "domainUrl", StringComparison.OrdinalIgnoreCase));
            if (!domainGiven && !string.IsNullOrEmpty(siteUrl))
                domainUrl = new Uri(siteUrl).GetLeftPart(UriPartial.Authority);
        }
    }

    /// <summary>The kinds of SharePoint library that the plug-in browses (setting libraryType).</summary>
    public enum LibraryTypes
    {
        DocumentLibrary,
        AssetLibrary
    }
}
