using System;
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines an object providing the metadata necessary to retrieve and activate token services.
    /// </summary>
    /// <remarks>
    /// This interface is designed to capture the configurable options for a token issuer.
    /// </remarks>
    public interface ITrustedIssuer
    {
        /// <summary>
        /// Gets or sets the name of the issuer.
        /// </summary>
        string IssuerName { get; set; }

        /// <summary>
        /// Gets or sets the thumbprint of the issuer encryption certificate.
        /// </summary>
        string Thumbprint { get; set; }

        /// <summary>
        /// Gets or sets the URI for the issuer's federation metadata document.
        /// </summary>
        string FederationMetadataLocation { get; set; }

        /// <summary>
        /// Gets or sets the number of milliseconds to wait before timing out when retrieving the federation metadata document.
        /// </summary>
        int Timeout { get; set; }

        /// <summary>
        /// Gets or sets the amount of time to wait before attempting to retrieve the federation metadata document afresh.
        /// </summary>
        TimeSpan UpdateFrequency { get; set; }

        /// <summary>
        /// Gets or sets the date and time of the last update in UTC.
        /// </summary>
        /// <value>
        /// The last update datetime.
        /// </value>
        DateTime LastMetadataAccess { get; set; }

        /// <summary>
        /// Gets or sets the type of the provider. Used to identify which objects to use when retrieving user data or interpreting this provider's token.
        /// </summary>
        string ProviderType { get; set; }

        /// <summary>
        /// Adds the claim mapping.
        /// </summary>
        /// <param name="claimMapping">The claim mapping.</param>
        void AddClaimMapping(IClaimMapping claimMapping);

        /// <summary>
        /// Gets the claim type key for the claim uri.
        /// </summary>
        /// <param name="claimTypeUri">The claim type URI.</param>
        /// <returns>The claim type key.</returns>
        string GetClaimTypeKeyForClaimUri(string claimTypeUri);
    }
}
