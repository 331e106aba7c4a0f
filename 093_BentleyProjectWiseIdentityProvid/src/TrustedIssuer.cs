using System;
using System.Collections.Generic;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Implementation of <see cref="ITrustedIssuer"/> that provides data about a trusted token issuer.
    /// </summary>
    public class TrustedIssuer : ITrustedIssuer
    {
        /// <summary>
        /// The claim key mapping of claim URI to key.
        /// </summary>
        private readonly Dictionary<string, string> m_claimKeyMapping;

        /// <summary>
        /// Gets or sets the name of the issuer.
        /// </summary>
        public string IssuerName { get; set; }

        /// <summary>
        /// Gets or sets the thumbprint of the issuer encryption certificate.
        /// </summary>
        public string Thumbprint { get; set; }

        /// <summary>
        /// Gets or sets the URI for the issuer's federation metadata document.
        /// </summary>
        public string FederationMetadataLocation { get; set; }

        /// <summary>
        /// Gets or sets the number of milliseconds to wait before timing out when retrieving the federation metadata document.
        /// </summary>
        public int Timeout { get; set; }

        /// <summary>
        /// Gets or sets the amount of time to wait before attempting to retrieve the federation metadata document afresh.
        /// </summary>
        public TimeSpan UpdateFrequency { get; set; }

        /// <summary>
        /// Gets or sets the date and time of the last update in UTC.
        /// </summary>
        /// <value>
        /// The last update datetime.
        /// </value>
        public DateTime LastMetadataAccess { get; set; }

        /// <summary>
        /// Gets or sets the type of the provider. Used to identify which objects to use when retrieving user data or interpreting this provider's token.
        /// </summary>
        public string ProviderType { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="TrustedIssuer"/> class.
        /// </summary>
        public TrustedIssuer()
        {
            Timeout = 300000;
            UpdateFrequency = TimeSpan.FromSeconds(600);

            m_claimKeyMapping = new Dictionary<string, string>();
        }

        /// <summary>
        /// Adds the claim mapping.
        /// </summary>
        /// <param name="claimMapping">The claim mapping.</param>
        public virtual void AddClaimMapping(IClaimMapping claimMapping)
        {
            m_claimKeyMapping[claimMapping.ClaimTypeUri] = claimMapping.ClaimTypeKey;
        }

        /// <summary>
        /// Gets the claim type key for the claim uri.
        /// </summary>
        /// <param name="claimTypeUri">The claim type URI.</param>
        /// <returns>The claim type key.</returns>
        public string GetClaimTypeKeyForClaimUri(string claimTypeUri)
        {
            if (m_claimKeyMapping.ContainsKey(claimTypeUri) == false)
                return null;

            return m_claimKeyMapping[claimTypeUri];
        }
    }
}
