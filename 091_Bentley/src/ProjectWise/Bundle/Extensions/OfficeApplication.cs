/*
 * Describes one Office release and answers two detection questions about it. IsInstalled reads
 * InstallRoot values under RegistryRoot in the 32-bit or 64-bit view, as set per entry. It then
 * requires at least one application listed in PIAComponents to have its own InstallRoot Path, and
 * records the matching view in Win64. IsPIAInstalled asks Windows Installer whether any
 * PIAComponents component is installed locally. Read Win64 only after IsInstalled, since
 * IsInstalled sets it as a side effect.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Bentley.Bundle.Extensions;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    public class OfficeApplication
    {
        /// <summary>
        /// The version and the display name are kept separately, e.g. OfficeAddinExtension passes
        /// ("16", "2016").
        /// </summary>
        public OfficeApplication(string version, string name)
        {
            m_name = name;
            m_version = version;
        }

        private string m_name;

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        private string m_version;

        public string Version
        {
            get { return m_version; }
            set { m_version = value; }
        }

        private string m_registryRoot;

        public string RegistryRoot
        {
            get { return m_registryRoot; }
            set { m_registryRoot = value; }
        }

        public RegistryEntry[] RegistryKeys { get; set; }

        public IDictionary<string, string> PIAComponents { get; set; }

        private bool m_win64;

        /// <summary>
        /// IsInstalled writes this when it finds a match, so any configured value is replaced by
        /// the view of the matching entry.
        /// </summary>
        public bool Win64
        {
            get { return m_win64; }
            set { m_win64 = value; }
        }

        /// <summary>
        /// Checks if office executables are installed.
        /// </summary>
        /// <returns>True if office is installed.</returns>
        public bool IsInstalled()
        {
            if (RegistryKeys == null) return false;

            foreach (var registryEntry in RegistryKeys)
            {
                // Build full registry key
                string key = String.Join(String.Empty, m_registryRoot, registryEntry.Key);
                WixInstallBA.RegistryKeyX hkey = null;
                if (registryEntry.Win64)
                    hkey = WixInstallBA.RegistryKeyX.LocalMachine64;
                else
                    hkey = WixInstallBA.RegistryKeyX.LocalMachine32;

                using (var regKey = hkey.OpenSubKey(key, WixInstallBA.REGOPTIONS.KEY_READ))
                {
                    if (regKey != null)
                    {
                        string path = regKey.GetValue(registryEntry.Name) as string;
                        // An empty or non-string value counts as not found, and the next entry is
                        // tried.
                        if (!string.IsNullOrEmpty(path))
                        {
                            // Loop over all applications and check for PIA and office path
                            foreach (string application in PIAComponents.Keys)
                            {
                                // Uses the same view as the matched entry, e.g.
                                // SOFTWARE\Microsoft\Office\16.0\Word\InstallRoot\; the first
                                // application with a non-empty Path ends the search.
                                key = String.Join(String.Empty, m_registryRoot, application, "\\InstallRoot\\");
                                using (var piaKey = hkey.OpenSubKey(key, WixInstallBA.REGOPTIONS.KEY_READ))
                                {
                                    if (piaKey != null)
                                    {
                                        string appPath = piaKey.GetValue("Path") as string;
                                        if (!string.IsNullOrEmpty(appPath))
                                        {
                                            // The OpenSubKey overloads work differently than the common .Net methods.
                                            // In this case the RegViewDefault does not refer to the actual registryview of
                                            // the running system.
                                            m_win64 = registryEntry.Win64;
                                            return true;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Checks if Primary Interop Assembly is installed. PIAs from Microsoft Office holds the installation id.
        /// </summary>
        /// <returns>True if PIA is installed.</returns>
        public bool IsPIAInstalled()
        {
            if (PIAComponents == null) return false;

            // Returns true as soon as any component reports the local install state; other states,
            // or an empty dictionary, give false.
            foreach (string application in PIAComponents.Keys)
            {
                string guid = PIAComponents[application];
                if (BundleExtensionUtility.ComponentSearch(guid))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
