using System.Linq;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines a claim mapping from proprietary source to claim types.
    /// </summary>
    public interface IClaimMapping
    {
        /// <summary>
        /// Gets or sets the claim type URI.
        /// </summary>
        string ClaimTypeUri { get; set; }

        /// <summary>
        /// Gets or sets the claim type key.
        /// </summary>
        string ClaimTypeKey { get; set; }

    }
}
