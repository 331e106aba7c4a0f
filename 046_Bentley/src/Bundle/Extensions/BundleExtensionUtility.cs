/*
 * Wraps Windows lookups for the installer: whether an MSI component is installed for this user,
 * reading string registry values, reading a file's product version, locating the Windows folder
 * and checking a directory for entries. The registry and file-version lookups catch their expected
 * failures and return null or an empty string instead of throwing.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Security;
using System.Linq;
using System.Runtime.InteropServices;

namespace Bentley.Bundle.Extensions
{
    internal static class NativeMethods
    {
        /// <summary>
        /// Only Local is named, so any other state MsiLocateComponent returns is simply not equal
        /// to it.
        /// </summary>
        public enum MsiInstallState
        {
            /// <summary>
            /// Installed for this user (does a scan). Has a valid path.
            /// </summary>
            Local = 3
        }

        /// <summary>
        /// With CharSet.Unicode the runtime binds the wide-character entry point and marshals
        /// strings as UTF-16.
        /// </summary>
        [DllImport("msi.dll", CharSet = CharSet.Unicode)]
        public static extern MsiInstallState MsiLocateComponent(
            string component,
            string path,
            ref uint pathSize);
    }

    internal static class BundleExtensionUtility
    {
        public static bool ComponentSearch(string guid)
        {
            uint pathSize = 0;
            // A null path with a size of zero asks only for the install state; no path is copied
            // out.
            var localInstallState = NativeMethods.MsiLocateComponent(guid, null, ref pathSize);
            // Absent, unknown or any other non-Local state gives false.
            if(NativeMethods.MsiInstallState.Local == localInstallState)
                return true;
            else
                return false;
        }

        public static string RegistrySearchString(string keyPath, string name, RegistryHive hive, RegistryView view)
        {
            try
            {
                // If the subkey is missing, key is null, the switch falls to default, and null is
                // returned.
                using (RegistryKey key = RegistryKey.OpenBaseKey(hive, view)?.OpenSubKey(keyPath))
                {
                    // handle only the types we are expecting
                    switch (key?.GetValueKind(name))
                    {
                        case RegistryValueKind.String: // Fall through.
                        // GetValue expands environment variables in ExpandString values before
                        // returning them.
                        case RegistryValueKind.ExpandString:

                            return (string)key?.GetValue(name); // We know that the value is a string.

                        // A missing value name makes GetValueKind throw IOException, which the
                        // filter below turns into a null result.
                        default:
                            // do nothing, we have no idea what the type is
                            break;
                    }
                }
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException || ex is IOException || ex is ObjectDisposedException)
            {
            }
            return null;
        }

        public static string GetFileVersion(string path)
        {
            try
            {
                // A missing file throws here, and the catch turns that into an empty string.
                var versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(path);

                return versionInfo.ProductVersion;
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        public static string WindowsFolder
        {
            get
            {
                string systemFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System);
                var parent = Directory.GetParent(systemFolderPath);
                // For example, C:\Windows\System32 gives C:\Windows.
                return parent.FullName;
            }
        }
        /// <summary>
        /// Returns false for a nonexistent path or a file path, and true if at least one entry
        /// exists.
        /// </summary>
        public static bool FolderHasContent(string path)
        {
            // Assumes the'path' is a directory
            return Directory.Exists(path)
                && (Directory.EnumerateFileSystemEntries(path).Any()
                || Directory.EnumerateDirectories(path).Any());
        }

    }
}
