/*
 * Exposes the registry key path used by the integration. It also reports, once per process,
 * whether a Martian language pack is registered under the local machine hive. The first lookup's
 * answer is cached in a static nullable flag, and later reads return it directly.
 */
using Microsoft.Win32;
using System;

using Bentley.ProjectWise.ConnectIntegration.Properties;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.ConnectIntegration.Utils
{
    internal static class Environment
    {
        public static string ConnectIntegrationRegistryKeyPath { get => @"SOFTWARE\Bentley\ProjectWise\ProjectWise iDesktop Integration\CONNECT"; }
        public static bool IsMartianLanguagePackInstalled
        {
            get => GetIsMartianLanguagePackInstalled();
        }

        private static bool? s_martianLanguageInstalled = null;

        private static bool GetIsMartianLanguagePackInstalled()
        {
            if (false == s_martianLanguageInstalled.HasValue)
            {
                // IntPtr.Size is 8 only in a 64-bit process, so a 32-bit process gets Wow6432Node
                // inserted, giving Software\Wow6432Node\Bentley\ProjectWise\Localization\.
                string martianLanguagePackRegistryPath = @"Software\" +
                    (8 == IntPtr.Size ? "" : @"Wow6432Node\") + // Before modifying, see https://stackoverflow.com/questions/23579940/confused-about-regpath-here-wow6432node-details-about
                    @"Bentley\ProjectWise\Localization\";

                // Set to false before probing so that, when neither key exists, the negative
                // result is cached too and the registry is not read again.
                s_martianLanguageInstalled = false;
                string martianLanguagePack64BitRegistryPath = martianLanguagePackRegistryPath + @"ProjectWise Language Pack - Martian (x64)\";
                using (var key = Registry.LocalMachine.OpenSubKey(martianLanguagePack64BitRegistryPath))
                {
                    if (key != null)
                    {
                        s_martianLanguageInstalled = true;
                        return s_martianLanguageInstalled.Value;
                    }
                }
                // The x64 pack key is tried first, and finding either key is enough.
                string martianLanguagePack32BitRegistryPath = martianLanguagePackRegistryPath + @"ProjectWise Language Pack - Martian (x86)\";
                using (var key = Registry.LocalMachine.OpenSubKey(martianLanguagePack32BitRegistryPath))
                {
                    if (key != null)
                    {
                        s_martianLanguageInstalled = true;
                        return s_martianLanguageInstalled.Value;
                    }
                }
            }

            return s_martianLanguageInstalled.Value;
        }
    }
}
