using Bentley.Bundle.Extensions;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using Microsoft.Win32;
using WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    partial class AutoCADAddinExtension : IBeBootstrapperApplication
    {
        #region Private members
        Engine m_engine = null;
        IDictionary<string, string> m_installedProducts = new Dictionary<string, string>();
        static readonly string PATH;
        static string s_variableFormat;
        static string s_featureConditionVariableFormat;
        static readonly string ACAD_LOCATION;
        static Entry[] s_productList;
        #endregion

        /// <summary>
        /// Subscribes to engine events
        /// </summary>
        /// <param name="baApplication"></param>
        public void Register(BootstrapperApplication baApplication)
        {
            m_engine = baApplication.Engine;
            m_engine.Log(LogLevel.Standard, "Register AutoCAD Addin Extension");
            baApplication.DetectBegin += baApplication_DetectBegin;
        }

        /// <summary>
        /// Called when detection is about to start
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void baApplication_DetectBegin(object sender, DetectBeginEventArgs e)
        {
            m_engine.Log(LogLevel.Standard, "Detecting AutoCAD...");

            Entry[] entries = DetectedProducts();
            SetVariablesForInstalledProducts(entries);
        }

        /// <summary>
        /// Extract Product ID from Regsitry subkey name
        /// </summary>
        /// <param name="regKey">Registry key name of details section of an installed AutoCAD application</param>
        /// <returns>String of form yyyyy-nnnnnnn</returns>
        private string ExtractProductId(string regKey)
        {
            int separatorPos = regKey.IndexOf("-");

            if (-1 == separatorPos)
                return string.Empty;

            return regKey.Substring(separatorPos + 1, regKey.Length - separatorPos - 1);
        }

        /// <summary>
        /// Tests that the given product was find in registry and that location actually exists on the file system
        /// </summary>
        /// <param name="regKey">Registry key name of details section of an installed AutoCAD application</param>
        /// <returns></returns>
        private bool ProductLocationExists(string regKey)
        {
            var location = BundleExtensionUtility.RegistrySearchString(regKey, ACAD_LOCATION, RegistryHive.LocalMachine, RegistryView.Registry64);
            return !string.IsNullOrEmpty(location) && Directory.Exists(location);
        }

        /// <summary>
        /// Finds all instances of AutoCAD in Registry and populates m_installedProducts
        /// </summary>
        void FindAllInRegistry()
        {
            string[] installedBuildFolders = RegistryGetSubKeyNames(PATH);

            foreach (var buildFolder in installedBuildFolders)
            {
                // Take only folders named in build number format
                if ('R' == buildFolder.First()) 
                {
                    string buildFolderPath = PATH + @"\" + buildFolder;
                    
                    // Get all sub folders of build folder that contains valid product id and refers to existing location
                    var products = from subKey in RegistryGetSubKeyNames(buildFolderPath)
                                   where !string.IsNullOrEmpty(ExtractProductId(subKey)) && ProductLocationExists(PATH + @"\" + buildFolder + @"\" + subKey)
                                   select new { Id = ExtractProductId(subKey), Key = subKey };

                    // Add product ids from above list to m_installedProducts dictionary
                    foreach(var product in products)
                        m_installedProducts[product.Id] = product.Key;
                }
            }
        }

        /// <summary>
        /// Finds out which, if any, products amongst returns those as collection of Entry objects
        /// </summary>
        /// <returns></returns>
        Entry[] DetectedProducts()
        {
            FindAllInRegistry();
            var detected = from required in s_productList join installed in m_installedProducts.Keys
                           on required.ProductId equals installed select required;
            return detected.ToArray();
        }

        /// <summary>
        /// Sets variables for found products
        /// </summary>
        /// <param name="entries"></param>
        void SetVariablesForInstalledProducts(Entry[] entries)
        {
            // Check whether we found any of the addins we are looking
            foreach (var entry in entries)
            {
                var variableName = String.Format(s_variableFormat, entry.Year);

                // First AutoCAD version found will assign feature variable
                if (!m_engine.StringVariables.Contains(variableName))
                {
                    m_engine.StringVariables[variableName] = "1";
                    m_engine.StringVariables[(String.Format(s_featureConditionVariableFormat, entry.Year))] = "1";
                }

                if (!m_engine.StringVariables.Contains(entry.Name))
                    m_engine.StringVariables[entry.Name] = m_installedProducts[entry.ProductId];

                m_engine.Log(LogLevel.Standard, entry.Name + " found");
            }
        }

        static string[] RegistryGetSubKeyNames(string keyPath)
        {
            try
            {
                using (var key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)?.OpenSubKey(keyPath))
                {
                    return key?.GetSubKeyNames() ?? Array.Empty<string>();
                }
            }
            catch (Exception e) when (e is SecurityException || e is UnauthorizedAccessException || e is IOException || e is ObjectDisposedException)
            {
                return Array.Empty<string>();
            }
        }
    }
}
