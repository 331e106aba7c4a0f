using System;
using System.Collections.Generic;
using System.IdentityModel.Configuration;
using System.IdentityModel.Metadata;
using System.IdentityModel.Tokens;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel.Security;
using System.Threading;
namespace Bentley
{
    public class StsSigningCertificateThumbprintUpdater
    {
        #region privates
        private string m_configFilePath;
        private IDictionary<string, string> m_updatedTrustedIssuers;
        private IDictionary<string, string> m_oldToNewThumbprint;
        private IDictionary<string, string> m_metadataToNewThumbprint;
        private X509CertificateValidationMode m_certificateValidationMode;
        private static Object s_xmlDocumentLock = new Object();
        #endregion privates

        /// <summary>
        /// Retrieve a new token signing certificate thumbprint from a federation metadata location, if it is for a trusted issuer in BentleyIssuerNameRegistry.
        /// Update the collection for the trusted issuer metadata and its latest token signing certificate thumbprint, and the collection for old thumbprint and
        /// the latest token signing certificate thumbprint.
        /// </summary>
        private void RetrieveThumbprintFromFederatedMetadata(ITrustedIssuer trustedIssuer)
        {
            FederationMetadataRetriever federationMetadataRetriever = new FederationMetadataRetriever(trustedIssuer.FederationMetadataLocation, trustedIssuer.Timeout, m_certificateValidationMode);
            X509Certificate2Collection col = federationMetadataRetriever.GetSigningCertificates();

            foreach (X509Certificate2 c in col)
            {
                if (!m_updatedTrustedIssuers.ContainsKey(c.Thumbprint))
                {
                    if (string.IsNullOrEmpty(trustedIssuer.Thumbprint))
                    {
                        m_metadataToNewThumbprint[trustedIssuer.FederationMetadataLocation] = c.Thumbprint;
                    }
                    else
                    {
                        m_oldToNewThumbprint[trustedIssuer.Thumbprint] = c.Thumbprint;
                    }
                    m_updatedTrustedIssuers.Add(c.Thumbprint, trustedIssuer.IssuerName);
                }
            }
        }

        /// <summary>
        /// Load the X509CertificateValidationMode from the configuration.
        /// </summary>
        private void LoadCertificateValidationModeFromConfig()
        {
            IdentityConfiguration config = BentleyIssuerNameRegistryReader.ParseConfigXml(ref m_configFilePath);
            if (null != config)
            {
                m_certificateValidationMode = config.CertificateValidationMode;
            }
            else
            {
                m_certificateValidationMode = IdentityConfiguration.DefaultCertificateValidationMode;
            }
        }
    }
}
