using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security;

namespace Bentley.Bundle.Extensions
{
    /// <summary>
    /// Helper functions
    /// </summary>
    internal static class BundleExtensionUtility
    {
        public static bool ComponentSearch(string guid)
        {
            uint pathSize = 0;

            if (NativeMethods.MsiInstallState.Local == NativeMethods.MsiLocateComponent(guid, null, ref pathSize))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Read string value from registry.
        /// </summary>
        /// <param name="keyPath">Path of registry key.</param>
        /// <param name="name">Name of registry value.</param>
        /// <param name="hive">Registry Hive.</param>
        /// <param name="view">Registry View.</param>
        /// <returns>Value of found string, or null.</returns>
        public static string RegistrySearchString(string keyPath, string name, RegistryHive hive, RegistryView view)
        {
            try
            {
                using (var regBaseKey = RegistryKey.OpenBaseKey(hive, view))
                using (var key = regBaseKey?.OpenSubKey(keyPath))
                {
                    switch (key?.GetValueKind(name))
                    {
                        case RegistryValueKind.ExpandString:
                        case RegistryValueKind.String:
                            return (string)key?.GetValue(name);
                        default:
                            return null;
                    }
                }
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException || ex is IOException || ex is ObjectDisposedException)
            {
                return null;
            }
        }

        /// <summary>
        /// Get version of the file at the given path
        /// </summary>
        /// <param name="path">Path of file.</param>
        /// <returns>The file version.</returns>
        public static string GetFileVersion(string path)
        {
            try
            {
                var versionInfo = FileVersionInfo.GetVersionInfo(path);
                return versionInfo.ProductVersion;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        public static string WindowsFolder
        {
            get
            {
                DirectoryInfo oneLevelUp = Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.System));
                return oneLevelUp.FullName;
            }
        }

        /// <summary>
        /// Checks if folder has content or subfolders
        /// </summary>
        /// <param name="path">Full path of the directory.</param>
        /// <returns>Bool if folder has content.</returns>
        public static bool FolderHasContent(string path)
        {
            return Directory.Exists(path) && (Directory.EnumerateFileSystemEntries(path).Any() || Directory.EnumerateDirectories(path).Any());
        }
    }
}
