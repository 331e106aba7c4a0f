/*
 * Finds a numeric region code for the connect client and caches it for the process. The code comes
 * first from the client's installed config file, found through an install path read from the
 * machine registry, and otherwise from a registry value looked up under the current user and then
 * the machine. Every lookup step swallows exceptions and yields 0, so 0 means not found
 * throughout, and a code is cached only once it is nonzero.
 */
using Microsoft.Win32;
using System;
using System.IO;
using System.Xml;
using System.Xml.XPath;

namespace IssuesResolution
{
    class BuddyCode
    {
        // current Buddy code
        private static string _connectClientLocation = "";
        /// <summary>
        /// 0 means unset, so when no source has a value every read of CurrentBuddyCode repeats all
        /// the lookups.
        /// </summary>
        private static int _buddyCode = 0;
        internal static int CurrentBuddyCode
        {
            get
            {
                // The config file wins over the registry: a nonzero config value is used even when
                // the registry also holds one.
                if (0 == _buddyCode)
                {
                    // First put the value from the CFG
                    int buddyCode = BuddiCodeCfgVal;
                    if (0 != buddyCode)
                    {
                        _buddyCode = buddyCode;
                    }
                    else
                    {
                        _buddyCode = BuddiCodeRegVal;
                    }
                }
                return _buddyCode;
            }
        }

        private static string ConnectClientLocation
        {
            get
            {
                // A null or empty cache triggers a registry read; if the key or the Location value
                // is missing, the result stays null and the read is repeated on the next access.
                if (!String.IsNullOrEmpty(_connectClientLocation))
                    return _connectClientLocation;

                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Bentley\BentleyDesktopClient\Install");
                if (null != key)
                {
                    // The as cast gives null for a value that is not a string, which is then
                    // treated the same as a missing value.
                    _connectClientLocation = key.GetValue("Location", null) as string;
                    key.Close();
                }

                return _connectClientLocation;
            }
        }

        /// <summary>
        /// Helper function remove duplicate code
        /// </summary>
        /// <param name="rootKey">key to search</param>
        /// <param name="keyPath">target key path</param>
        /// <param name="keyName">target value</param>
        /// <returns>numeric value found</returns>
        private static int GetNumericRegValue(RegistryKey rootKey, string keyPath, string keyName)
        {
            // Starts at 0, so a missing root, key or value, an unparsable string or any exception
            // all return 0.
            int value = 0;
            if (null != rootKey)
            {
                RegistryKey key = null;
                try
                {
                    key = rootKey.OpenSubKey(keyPath);
                    if (null != key)
                    {
                        string sValue = key.GetValue(keyName, null) as string;
                        if (!String.IsNullOrEmpty(sValue))
                        {
                            // TryParse writes 0 into value on failure, so a non-numeric string
                            // gives 0 rather than an error.
                            int.TryParse(sValue, out value);
                        }
                    }
                }
                catch { }
                finally
                {
                    // Closes the subkey even when reading or parsing throws.
                    if (null != key)
                        key.Close();
                }
            }
            return value;
        }

        /// <summary>
        /// Read the Buddy Code from the config file
        /// </summary>
        private static int BuddiCodeCfgVal
        {
            get
            {
                int buddyCode = 0;
                try
                {
                    // With no install location there is no config path to read, and the caller
                    // falls back to the registry.
                    if (String.IsNullOrEmpty(ConnectClientLocation))
                        return 0;

                    string configPath = Path.Combine(ConnectClientLocation, "Bentley.Connect.Client.exe.config");
                    if (!File.Exists(configPath))
                        return 0;

                    XmlDocument config = new XmlDocument();
                    // With no resolver set, loading does not fetch external DTDs or entities
                    // referenced by the file.
                    config.XmlResolver = null;
                    config.Load(configPath);
                    XmlNode appSettings = config.SelectSingleNode("//appSettings");
                    if (null == appSettings)
                        return 0;
                    // The path starts with //, so it searches from the document root rather than
                    // only inside appSettings, and takes the first add element with that key
                    // anywhere in the file.
                    XmlNode addNode = appSettings.SelectSingleNode("//add[@key='BUDDI_REGION_CODE']");
                    if (null == addNode)
                        return 0;
                    XmlAttribute attrValue = addNode.Attributes["value"];
                    if (null == attrValue)
                        return 0;
                    // A non-numeric value attribute leaves buddyCode at 0.
                    Int32.TryParse(attrValue.Value, out buddyCode);
                }
                catch { }
                return buddyCode;
            }
        }

        /// <summary>
        /// read the Buddy Region value from the registry
        /// It may on in HKCU or HKLM
        /// </summary>
        private static int BuddiCodeRegVal
        {
            get
            {
                // A nonzero value under the current user takes priority; the machine-wide key is
                // read only when the user value is 0 or absent.
                int value = GetNumericRegValue(Registry.CurrentUser, @"Software\Bentley", "BuddiRegionCode");
                if (0 != value)
                    return value;

                value = GetNumericRegValue(Registry.LocalMachine, @"SOFTWARE\Bentley", "BuddiRegionCode");
                return value;
            }
        }
    }
}
