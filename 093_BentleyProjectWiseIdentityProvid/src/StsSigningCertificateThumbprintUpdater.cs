using System.IO;
using System.Configuration;
using System.Xml;
using System.Collections.Generic;
using System.Linq;
using System.IdentityModel.Configuration;
using System.Security.Cryptography.X509Certificates;
using System;
using System.ServiceModel.Security;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class encapsulates logic for updating the signing certificate thumbprint(s) that are configured.
    /// </summary>
    public class StsSigningCertificateThumbprintUpdater
    {
        private static object s_xmlDocumentLock = new object();
        private string m_configFilePath;
        private IDictionary<string, string> m_updatedTrustedIssuers;
        private IDictionary<string, string> m_oldToNewThumbprint;
        private IDictionary<string, string> m_metadataToNewThumbprint;
        private X509CertificateValidationMode m_certificateValidationMode;
        private X509RevocationMode m_revocationMode;
        private StoreLocation m_storeLocation;

        /// <summary>
        /// This method is responsible for retrieving the <c>Thumbprint</c> from a supplied Federation Metadata file.
        /// </summary>
        /// <param name="trustedIssuer">Represents the <c>trustedIssuer</c> from <see cref="System.IdentityModel.Configuration.IdentityConfiguration.IssuerNameRegistry"/>.<c>TrustedIssuers</c> Dictionary.</param>
        private void RetrieveThumbprintFromFederatedMetadata(ITrustedIssuer trustedIssuer)
        {
            var federationMetadataRetriever = new FederationMetadataRetriever(trustedIssuer.FederationMetadataLocation, trustedIssuer.Timeout,
                                                                              m_certificateValidationMode, m_revocationMode, m_storeLocation);

            foreach (var certificate in federationMetadataRetriever.GetSigningCertificates())
            {
                if (!m_updatedTrustedIssuers.ContainsKey(certificate.Thumbprint))
                {
                    // Issuers without a configured thumbprint are recorded by their metadata location,
                    //  the others by their current thumbprint.
                    if (string.IsNullOrEmpty(trustedIssuer.Thumbprint))
                        m_metadataToNewThumbprint[trustedIssuer.FederationMetadataLocation] = certificate.Thumbprint;
                    else
                        m_oldToNewThumbprint[trustedIssuer.Thumbprint] = certificate.Thumbprint;

                    m_updatedTrustedIssuers.Add(certificate.Thumbprint, trustedIssuer.IssuerName);
                }
            }
        }

        /// <summary>
        /// Updates thumbprint in the config file.
        /// </summary>
        /// <param name="configFilePath">Path to the config file.</param>
        /// <param name="metadataBasedIssuers">Existing trusted issuer that should be updated.</param>
        /// <returns>Whether the attempt to update was successful</returns>
        private bool UpdateConfigFile(string configFilePath, List<ITrustedIssuer> metadataBasedIssuers)
        {
            DateTime lastMetadataAccessTime = DateTime.UtcNow;
            using (new Lock(s_xmlDocumentLock))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(configFilePath);

                XmlNode trustedIssuers = doc.SelectSingleNode("//configuration/system.identityModel/identityConfiguration/issuerNameRegistry/trustedIssuers");

                const string xPathToTrustedIssuers = @"//configuration/system.identityModel/identityConfiguration/issuerNameRegistry/trustedIssuers";
                if (trustedIssuers == null)
                {
                    Log.Debug("pwise.security.sts", this, string.Format("XPath expression '{0}' did not yield any results.", xPathToTrustedIssuers));
                    return false;
                }

                foreach (XmlNode node in trustedIssuers.ChildNodes)
                {
                    if (string.Equals("trustedIssuer", node.LocalName))
                    {
                        XmlAttribute federationMetadataLocationAttr = node.Attributes["federationMetadataLocation"];
                        if (federationMetadataLocationAttr == null || string.IsNullOrWhiteSpace(federationMetadataLocationAttr.Value))
                        {
                            // This trustedIssuer is just a single cert or has an unusual configuration, we skip updating trustedIssuer without a FedMetaData Url.
                            continue;
                        }

                        bool updatedThumbprint = false;
                        XmlAttribute thumbPrintAttr = node.Attributes["thumbprint"];

                        if (thumbPrintAttr == null || string.IsNullOrWhiteSpace(thumbPrintAttr.Value))
                        {
                            if (thumbPrintAttr == null)
                                thumbPrintAttr = doc.CreateAttribute("thumbprint");

                            string tempThumbPrint;
                            if (m_metadataToNewThumbprint.TryGetValue(federationMetadataLocationAttr.Value, out tempThumbPrint))
                            {
                                thumbPrintAttr.Value = tempThumbPrint;
                                node.Attributes.Prepend(thumbPrintAttr);
                                updatedThumbprint = true;
                            }
                        }
                        else
                        {
                            if (m_oldToNewThumbprint.ContainsKey(thumbPrintAttr.Value))
                            {
                                string tempThumbPrint;
                                if (m_oldToNewThumbprint.TryGetValue(thumbPrintAttr.Value, out tempThumbPrint))
                                {
                                    thumbPrintAttr.Value = tempThumbPrint;
                                    updatedThumbprint = true;
                                }
                            }

                        }

                        XmlAttribute nameAttr = node.Attributes["name"];

                        // If we were able to recalculate thumbprint (updatedThumbprint == true) or the trustedIssuers had an attribute "name"
                        //  whose value is in the list of Issuer Names that were updated, then let's update their metadata access time.
                        if (updatedThumbprint || (nameAttr != null) && TrustedIssuerPredicate.FindTrustedIssuerByName(metadataBasedIssuers, nameAttr.Value) != null)
                        {
                            XmlAttribute lastMetadataAccessTimeAttr = doc.CreateAttribute("lastMetadataAccessTime");
                            if (lastMetadataAccessTimeAttr != null)
                            {
                                lastMetadataAccessTimeAttr.Value = lastMetadataAccessTime.ToString("yyyyMMddHHmmssfff");
                                node.Attributes.Append(lastMetadataAccessTimeAttr);
                            }
                        }
                    }
                }

                doc.Save(configFilePath);
                return true;
            }
        }

        /// <summary>
        /// Loads certificate validation mode from the certificate validation bridge.
        /// </summary>
        private void LoadCertificateValidationModeFromConfig()
        {
            IdentityConfiguration identityConfiguration = ConfigurationHelper.GetIdentityConfiguration(out m_configFilePath);
            if (identityConfiguration != null)
            {
                m_certificateValidationMode = identityConfiguration.CertificateValidationMode;
                m_revocationMode = identityConfiguration.RevocationMode;
                m_storeLocation = identityConfiguration.TrustedStoreLocation;
            }
            else
            {
                m_certificateValidationMode = IdentityConfiguration.DefaultCertificateValidationMode;
                m_revocationMode = IdentityConfiguration.DefaultRevocationMode;
                m_storeLocation = IdentityConfiguration.DefaultTrustedStoreLocation;
            }
        }

        /// <summary>
        /// Constructs a new instance of <c>StsSigningCertificateThumbprintUpdater</c>
        /// </summary>
        /// <param name="configFilePath">File location of the config file.</param>
        public StsSigningCertificateThumbprintUpdater(string configFilePath)
        {
            if (string.IsNullOrWhiteSpace(configFilePath))
            {
                Log.Debug("pwise.security.sts", this, "ConfigFilePath is not specified.");
                throw new ArgumentNullException("configFilePath");
            }

            m_configFilePath = configFilePath;
            m_updatedTrustedIssuers = new Dictionary<string, string>();
            m_oldToNewThumbprint = new Dictionary<string, string>();
            m_metadataToNewThumbprint = new Dictionary<string, string>();
            this.LoadCertificateValidationModeFromConfig();
        }

        /// <summary>
        /// Updates thumbprint of issuer with new signing certificate from metadata.
        /// </summary>
        /// <param name="metadataBasedIssuers">Existing trusted issuers that should be updated.</param>
        /// <returns>Whether the config file was updated.</returns>
        public bool UpdateThumprints(List<ITrustedIssuer> metadataBasedIssuers)
        {
            try
            {
                // Empty our list of updated thumbprints with each iteration.
                m_updatedTrustedIssuers.Clear();

                bool anyFedMetaDataTrustedIssuers = false;

                // Go through all TrustedIssuers
                foreach (var trustedIssuer in metadataBasedIssuers)
                {
                    // Validate FederationMetadataLocation.
                    // Only valid, non-empty URIs should be considered.  Malformed Uri's probably indicate that they are not using metadata based
                    //  configuration at all.
                    Uri federationMetadataLocationUri;
                    if (string.IsNullOrWhiteSpace(trustedIssuer.FederationMetadataLocation) ||
                        !Uri.TryCreate(trustedIssuer.FederationMetadataLocation, UriKind.Absolute, out federationMetadataLocationUri) ||
                        (DateTime.UtcNow.Subtract(trustedIssuer.LastMetadataAccess) < trustedIssuer.UpdateFrequency) ||
                        // Trusted issuers with URL such as http://login.live.com/ws are used with the SAML trust handler something are skipped.
                        federationMetadataLocationUri.Scheme != Uri.UriSchemeHttps)
                    {
                        Log.Debug("pwise.security.sts", this, "Provided metadata url is invalid. " +
                            string.Format("Metadata url must be a non-empty, valid and secure HTTPS URI, provided url was: '{0}'", trustedIssuer.FederationMetadataLocation ?? "NULL"));
                        continue;
                    }

                    // Retrieve the metadata (/FederationMetadata/2007-06/FederationMetadata.xml) and store the thumbprint
                    RetrieveThumbprintFromFederatedMetadata(trustedIssuer);
                    anyFedMetaDataTrustedIssuers = true;
                }

                if (!anyFedMetaDataTrustedIssuers)
                    return false;

                // Persist the new thumbprints to the BridgeConfig (secure location in ProgramData).
                //  The Bentley-CHE-STS (IdentityProvider) will only pick up the new thumbprint once the bridge configuration is updated.
                bool bWasConfigFileUpdated = this.UpdateConfigFile(m_configFilePath, metadataBasedIssuers);

                // Ensure that the freshly updated configuration is loaded into memory before we attempt to read it again.
                //  If we do not call these lines, then IdentityConfiguration.GetSecurityTokenHandlers() will load the old values instead
                //  of what we just saved to the file system.
                if (bWasConfigFileUpdated)
                {
                    ConfigurationManager.RefreshSection("system.identityModel");
                }

                return bWasConfigFileUpdated;
            }
            catch (Exception ex)
            {
                // Allow the IDleProvider to determine an appropriate goto state instead of re-throwing the Exception.
                Log.Debug("pwise.security.sts", this, string.Format("Exception occurred: {0}", ex));
            }

            return false;
        }
    }
}
