using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

using Microsoft.Win32;

namespace Bentley.Bundle.Extensions
{
    /// <summary>
    /// These methods are for use after detecting the platform general install properties,
    /// since most don't really tag along in that phase, then we mostly work in the
    /// context of AFTER we have the bundle-level general information.
    /// </summary>
    internal static class BundleExtensionUtility
    {
        public static bool ComponentSearch(string guid)
        {
            uint pcchBuf = 0;
            if (NativeMethods.MsiInstallState.Local == NativeMethods.MsiLocateComponent(guid, null, ref pcchBuf))
                return true;
            else
                return false;
        }

        public static string RegistrySearchString(string keyPath, string name, RegistryHive hive, RegistryView view)
        {
            try
            {
                using (RegistryKey regKey = RegistryKey.OpenBaseKey(hive, view)?.OpenSubKey(keyPath))
                {
                    switch (regKey?.GetValueKind(name))
                    {
                        case RegistryValueKind.String:
                        case RegistryValueKind.ExpandString:
                            return (string)regKey?.GetValue(name);
                    }
                }
            }
            // ignore these exceptions
            catch (Exception ex) when (ex is System.Security.SecurityException || ex is UnauthorizedAccessException ||
                ex is System.IO.IOException || ex is ObjectDisposedException) { }

            return null;
        }

        public static string GetFileVersion(string path)
        {
            try
            {
                FileVersionInfo versionInfo = FileVersionInfo.GetVersionInfo(path);
                // Perpetuem decisions to rely on either FileVersion or ProductVersion
                string versionText = versionInfo.ProductVersion;
                return versionText;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }


        public static string WindowsFolder
        {
            get { return Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.System)).FullName; }
        }

        public static bool FolderHasContent(string path) {
            var exists = Directory.Exists(path);
            return exists && (Directory.EnumerateFileSystemEntries(path).Any() || Directory.EnumerateDirectories(path).Any()); 
        }
    }

    /// <summary>
    ///     Native methods we need to call
    /// </summary>
    internal static class NativeMethods
    {
        [DllImport("msi.dll", CharSet = CharSet.Unicode)]
        public static extern MsiInstallState MsiLocateComponent(string component, string path, ref uint pathSize);

        public enum MsiInstallState
        {
            Local = 3,
        }
    }
}
