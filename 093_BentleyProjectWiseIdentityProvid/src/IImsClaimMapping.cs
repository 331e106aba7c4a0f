using System.Security.Claims;
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines an object containing Ims claims mapping to claim types.
    /// </summary>
    public interface IImsClaimMapping : IClaimMapping
    {
        /// <summary>
        /// Gets or sets the name of the search api result field.
        /// </summary>
        string SearchResultField { get; set; }

    }
}
