using System;
using System.Collections.Generic;
using System.Linq;
namespace Bentley
{
    public class TrustedIssuer : ITrustedIssuer
    {
        #region Members
        /// <summary>
        /// A uniquely identifiable string for the Trusted Issuer.
        /// </summary>
        protected string m_issuerName;
        /// <summary>
        /// The thumbprint of a token signing certificate associated with the Trusted Issuer.
        /// </summary>
        protected String m_thumbprint;
        /// <summary>
        /// Location to the .xml containing the Federation Metadata of the Security Token Service (STS).
        /// </summary>
        protected String m_federationMetadataLocation;
        /// <summary>
        /// Request time out in miliiseconds for retrieving the metadata file or the security token from the STS.
        /// </summary>
        protected int m_timeout;
        /// <summary>
        /// Time frequency to perform metadata updating.
        /// </summary>
        protected TimeSpan m_updateFrequency;
        /// <summary>
        /// Last retrieval of metadata.
        /// </summary>
        protected DateTime m_lastMetadataAccess;
        /// <summary>
        /// Provider type, maybe used when more than one type of user profile providers (e.g. IMS, LDAP) are set up.
        /// </summary>
        protected String m_providerType;
        protected Dictionary<string, string> m_claimKeyMapping { get; set; }
        #endregion
        public TrustedIssuer()
        {
            this.Timeout = 10000;
            TimeSpan updateAfter = TimeSpan.FromSeconds(600);
            this.UpdateFrequency = updateAfter;
            this.m_claimKeyMapping = new Dictionary<string, string>();
        }
        #region ITrustedIssuer Members

        /// <summary>
        /// A uniquely identifiable string for the Trusted Issuer.
        /// </summary>
        public virtual String IssuerName
        {
            get
            {
                return this.m_issuerName;
            }
            set
            {
                this.m_issuerName = value;
            }
        }

        /// <summary>
        /// The thumbprint of a token signing certificate associated with the Trusted Issuer.
        /// </summary>
        public virtual String Thumbprint
        {
            get
            {
                return this.m_thumbprint;
            }
            set
            {
                this.m_thumbprint = value;
            }
        }

        /// <summary>
        /// Location to the .xml containing the Federation Metadata of the Security Token Service (STS).
        /// </summary>
        public virtual String FederationMetadataLocation
        {
            get
            {
                return this.m_federationMetadataLocation;
            }
            set
            {
                this.m_federationMetadataLocation = value;
            }
        }

        /// <summary>
        /// Request time out in miliiseconds for retrieving the metadata file or the security token from the STS.
        /// </summary>
        public virtual int Timeout
        {
            get
            {
                return this.m_timeout;
            }
            set
            {
                this.m_timeout = value;
            }
        }

        /// <summary>
        /// When the cached metadata will be retrieved and updated.
        /// </summary>
        public virtual TimeSpan UpdateFrequency
        {
            get
            {
                return this.m_updateFrequency;
            }
            set
            {
                this.m_updateFrequency = value;
            }
        }

        /// <summary>
        /// Last retrieval of metadata.
        /// </summary>
        public virtual DateTime LastMetadataAccess
        {
            get
            {
                return this.m_lastMetadataAccess;
            }
            set
            {
                this.m_lastMetadataAccess = value;
            }
        }

        /// <summary>
        /// Provider type, maybe used when more than one type of user profile providers (e.g. IMS, LDAP) are set up.
        /// </summary>
        public virtual String ProviderType
        {
            get
            {
                return this.m_providerType;
            }
            set
            {
                this.m_providerType = value;
            }
        }

        /// <summary>
        /// Add a claim into the map table.
        /// </summary>
        public virtual void AddClaimMapping(IClaimMapping claimMapping)
        {
            m_claimKeyMapping[claimMapping.ClaimTypeUri] = claimMapping.ClaimTypeKey;
        }

        /// <summary>
        /// Given a claim type uri, returns the claim type key.
        /// </summary>
        public virtual string GetClaimTypeKeyForClaimUri(String claimTypeUri)
        {
            if (!m_claimKeyMapping.ContainsKey(claimTypeUri))
                return null;

            return m_claimKeyMapping[claimTypeUri];
        }
        #endregion
    }
}
