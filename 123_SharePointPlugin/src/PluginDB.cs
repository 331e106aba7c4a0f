namespace SharePointPlugin
{
    using System;
    using System.IO;

    /// <summary>
    /// The plug-in's local store: a folder under the user's local application data that holds the SharePoint icon
    /// and the cookie store (Plugin.iconPath, Plugin.cookieStorePath).
    /// </summary>
    internal static class PluginDB
    {
        public static string Folder { get; private set; }

        public static void Initialize()
        {
            Folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Bentley", "SharePointPlugin");
            Directory.CreateDirectory(Folder);
            Plugin.iconPath = Path.Combine(Folder, "SharePoint.ico");
            Plugin.cookieStorePath = Path.Combine(Folder, "Cookies");
        }
    }
}
