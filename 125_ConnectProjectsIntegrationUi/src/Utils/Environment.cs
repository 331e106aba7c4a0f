/*
 * Builds registry locations from the executing assembly's product version and caches the results.
 * The version is cut to its first two dot-separated parts. That value forms the CONNECT projects
 * key path, and it also names the HKLM keys probed to tell whether the Martian language pack is
 * installed. Both results are kept in static fields after they are computed.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using Microsoft.Win32;

namespace ConnectProjectsIntegration.Ui.Utils
{
    static class Environment
    {
        public static string ProjectWiseVersionRegistryString
        {
            get
            {
                // Only a successful parse is cached; an empty result is computed again on each
                // call.
                if (s_projectWiseVersionRegistryString == null)
                {
                    string productVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductVersion;
                    if (string.IsNullOrEmpty(productVersion))
                        return "";

                    int dotIndex = productVersion.IndexOf('.', productVersion.IndexOf('.') + 1);
                    if (-1 == dotIndex)
                        return "";

                    s_projectWiseVersionRegistryString = productVersion.Substring(0, dotIndex);
                }
                return s_projectWiseVersionRegistryString;
            }
        }

        public static string ConnectProjectsRegistryKeyPath
        {
            get
            {
                return @"Software\Bentley\ProjectWise iDesktop Integration\" + ProjectWiseVersionRegistryString + @"\CONNECT projects";
            }
        }

        public static bool IsMartianLanguagePackInstalled
        {
            get
            {
                if (!s_martianLanguageInstalled.HasValue)
                {
                    // A 32-bit process (IntPtr.Size 4) looks under Wow6432Node, while a 64-bit
                    // process uses the plain Software path.
                    string regKeyBase = @"Software\" + (8 == IntPtr.Size ? "" : @"Wow6432Node\") + @"Bentley\";

                    // Starts as false so the cached answer is set even when neither key exists.
                    s_martianLanguageInstalled = false;

                    // The x64 pack is probed first, and finding either key answers true.
                    string x64RegKeyString = regKeyBase + @"ProjectWise Language Pack - Martian (x64)\" + ProjectWiseVersionRegistryString;
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(x64RegKeyString))
                    {
                        if (null != key)
                        {
                            s_martianLanguageInstalled = true;
                            return s_martianLanguageInstalled.Value;
                        }
                    }

                    string x86RegKeyString = regKeyBase + @"ProjectWise Language Pack - Martian (x86)\" + ProjectWiseVersionRegistryString;
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(x86RegKeyString))
                    {
                        if (null != key)
                        {
                            s_martianLanguageInstalled = true;
                            return s_martianLanguageInstalled.Value;
                        }
                    }
                }
                return s_martianLanguageInstalled.Value;
            }
        }

        // privates

        private static string s_projectWiseVersionRegistryString = null;

        private static bool? s_martianLanguageInstalled;
    }
}
