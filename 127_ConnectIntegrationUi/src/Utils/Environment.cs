/*
 * Gets two cached facts about the running environment: a major.minor version string cut from the
 * executing assembly's product version, and whether a language pack's registry key exists under
 * the local machine hive. The language-pack check depends on the version string, because that
 * string ends the registry path it probes. Each result is stored in a static field after it is
 * first computed.
 */
using Microsoft.Win32;
using System.Diagnostics;
using System.Reflection;

namespace ConnectIntegration.Ui.Utils
    {
    /// <summary>
    /// Has miscellaneous helper attributes and functions for getting information about the environment in which the PW IP is running.
    /// </summary>
    static class Environment
        {
        /// <summary>
        /// Version information string for the running version of ProjectWise.
        /// </summary>
        public static string ProjectWiseVersionRegistryString
            {
            get
                {
                if (s_projectWiseVersionRegistryString == null)
                    {
                    string pwiVersion = FileVersionInfo.GetVersionInfo (Assembly.GetExecutingAssembly ().Location).ProductVersion;

                    if (string.IsNullOrEmpty (pwiVersion))
                        return ("");

                    int pos = pwiVersion.IndexOf ('.', pwiVersion.IndexOf ('.') + 1);

                    if (-1 == pos)
                        return ("");

                    // Only a successful cut is cached. The empty-string returns above leave the
                    // field null, so the version is read again on every call.
                    s_projectWiseVersionRegistryString = pwiVersion.Substring (0, pos);
                    }

                return s_projectWiseVersionRegistryString;
                }
            }

        /// <summary>
        /// A value indicating whether or not the ProjectWise Martian Language Pack is installed.
        /// </summary>
        public static bool IsMartianLanguagePackInstalled
            {
            get
                {
                if (!s_martianLanguageInstalled.HasValue)
                    {
                    // In a process where a pointer is not 8 bytes, the path gets "Wow6432Node\"
                    // inserted before "Bentley\".
                    string regKeyGenericForProgram = @"Software\" + ((System.IntPtr.Size == 8) ? "" : @"Wow6432Node\") + @"Bentley\";
                    string regKeySpecificForProgram;

                    // Preset to false so that finding neither key caches false, and the registry
                    // is not searched again.
                    s_martianLanguageInstalled = false;

                    // Check for 64-bit version first
                    regKeySpecificForProgram = regKeyGenericForProgram + "ProjectWise Language Pack - Martian (x64)" + @"\" + ProjectWiseVersionRegistryString;

                    // The x64 key is tried before the x86 key. Either one existing is enough to
                    // return true.
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey (regKeySpecificForProgram))
                        {
                        if (null != key)
                            {
                            s_martianLanguageInstalled = true;
                            return (s_martianLanguageInstalled.Value);
                            }
                        }

                    // Check for 32-bit version next
                    regKeySpecificForProgram = regKeyGenericForProgram + "ProjectWise Language Pack - Martian (x86)" + @"\" + ProjectWiseVersionRegistryString;

                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey (regKeySpecificForProgram))
                        {
                        if (null != key)
                            {
                            s_martianLanguageInstalled = true;
                            return (s_martianLanguageInstalled.Value);
                            }
                        }
                    }

                return s_martianLanguageInstalled.Value;
                }
            }


        /// <summary>
        /// Null means "not yet computed".
        /// </summary>
        private static string s_projectWiseVersionRegistryString = null;
        private static bool? s_martianLanguageInstalled;
        }
    }
