/*
 * Downloads federation metadata from a configured URL and collects the X.509 certificates that STS
 * role descriptors mark for signing. The constructor fixes the location, timeout and certificate
 * validation settings. GetSigningCertificates applies them to a MetadataSerializer, fetches the
 * document through a WebRequest, and hands each entity descriptor to the private overload. That
 * overload walks the security token service roles and their key descriptors. Errors while fetching
 * or parsing are logged, and the method returns whatever certificates were gathered up to that
 * point. An empty collection can therefore mean either that there are no signing keys or that an
 * error occurred.
 */
using System;
using System.Net;
using System.IdentityModel.Metadata;
using System.ServiceModel.Security;
using System.Security.Cryptography.X509Certificates;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// provides facilities for retrieving metadata from a live STS
    /// </summary>
    public class FederationMetadataRetriever
    {
        private string m_federationMetadataLocation;
        private X509CertificateValidationMode m_certValidationMode;
        private X509RevocationMode m_revocationMode;
        private StoreLocation m_trustedStoreLocation;
        /// <summary>
        /// Milliseconds, applied to WebRequest.Timeout; after construction it is always greater
        /// than zero.
        /// </summary>
        private int m_metadataRequestTimeout;

        /// <summary>
        /// By default, the certificates the serializer checks are validated by peer or chain trust,
        /// with online revocation checks against the local machine store.
        /// </summary>
        public FederationMetadataRetriever(string location, int timeout, X509CertificateValidationMode validationMode = X509CertificateValidationMode.PeerOrChainTrust, X509RevocationMode revocationMode = X509RevocationMode.Online, StoreLocation storeLocation = StoreLocation.LocalMachine)
        {
            if (String.IsNullOrEmpty(location))
            {
                Log.Debug(Logging.Namespace, this, String.Format("Web exception occurred: location of federated metadata is not specified."));
                // A null or empty location fails here at construction, before any request is made.
                throw new ArgumentException("location");
            }
            m_federationMetadataLocation = location;
            m_certValidationMode = validationMode;
            m_revocationMode = revocationMode;
            m_trustedStoreLocation = storeLocation;
            m_metadataRequestTimeout = timeout;
            // A timeout of zero or below, e.g. -1, becomes 10000 ms, which is ten seconds.
            if (0 >= m_metadataRequestTimeout)
            {
                // set to default request timeout
                m_metadataRequestTimeout = 10000;
            }
        }

        /// <summary>
        /// retrieve live STS signing certificates from metadata location
        /// </summary>
        /// <returns></returns>
        public X509Certificate2Collection GetSigningCertificates()
        {
            X509Certificate2Collection signingCertificates = new X509Certificate2Collection();
            try
            {
                MetadataSerializer metadataSerializer = new MetadataSerializer();
                // These settings must be applied before ReadMetadata, which uses them while
                // reading the document.
                metadataSerializer.CertificateValidationMode = m_certValidationMode;
                metadataSerializer.TrustedStoreLocation = m_trustedStoreLocation;
                metadataSerializer.RevocationMode = m_revocationMode;

                WebRequest request = WebRequest.Create(m_federationMetadataLocation);
                request.Timeout = m_metadataRequestTimeout;
                Log.Debug(Logging.Namespace, this,
                    String.Format("Requesting metadata from {0} with a timeout of {1} milliseconds",
                        m_federationMetadataLocation, m_metadataRequestTimeout));
                MetadataBase metadata;
                using (WebResponse response = request.GetResponse())
                {
                    // ReadMetadata consumes the stream inside the using block, and the response is
                    // disposed once parsing is done.
                    metadata = metadataSerializer.ReadMetadata(response.GetResponseStream());
                }

                // metadata for STRS could be provided in two formats:
                //    - either only one entity descriptor
                //    - or multiple with entity descriptors in entity collection
                EntityDescriptor entityDescriptor = metadata as EntityDescriptor;
                // An EntitiesDescriptor holds several entity descriptors, and the certificates
                // from every child are merged into one collection.
                if (entityDescriptor == null)
                {
                    EntitiesDescriptor entityDescriptors = metadata as EntitiesDescriptor;
                    // Any other metadata type yields an empty collection.
                    if (entityDescriptors == null)
                    {
                        // if metadata does not have entities we just exit
                        return signingCertificates;
                    }
                    foreach (EntityDescriptor ed in entityDescriptors.ChildEntities)
                    {
                        signingCertificates.AddRange(GetSigningCertificates(ed));
                    }
                }
                else
                {
                    signingCertificates.AddRange(GetSigningCertificates(entityDescriptor));
                }
            }
            catch (Exception e)
            {
                // Network, timeout, parsing and validation errors all end here, so the caller sees
                // only a possibly empty collection.
                Log.Debug(Logging.Namespace, this, String.Format("Exception occurred: {0}", e));
            }
            return signingCertificates;
        }

        private X509Certificate2Collection GetSigningCertificates(EntityDescriptor entityDescriptor)
        {
            X509Certificate2Collection signingCertificates = new X509Certificate2Collection();
            foreach (RoleDescriptor rd in entityDescriptor.RoleDescriptors)
            {
                SecurityTokenServiceDescriptor sts = rd as SecurityTokenServiceDescriptor;
                // Roles other than security token service descriptors, and roles without keys, are
                // skipped.
                if (sts != null && null != sts.Keys)
                {
                    foreach (KeyDescriptor kd in sts.Keys)
                    {
                        // Keys meant for another use, e.g. encryption, are ignored.
                        if ((KeyType.Signing == kd.Use) && (null != kd.KeyInfo))
                        {

                            System.IdentityModel.Tokens.X509RawDataKeyIdentifierClause clause;
                            // Only keys carried as raw X.509 data produce certificates; other key
                            // info forms are skipped.
                            if (kd.KeyInfo.TryFind(out clause) && (null != clause))
                            {
                                signingCertificates.Add(new X509Certificate2(clause.GetX509RawData()));
                            }
                        }
                    }
                }
            }
            return signingCertificates;
        }
    }
}
