/*
 * Adds the search API result field read from a claim mapping's searchResultField attribute by the
 * IMS registry.
 */
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class ImsClaimMapping : ClaimMapping, IImsClaimMapping
    {
        public string SearchResultField { get; set; }

        public ImsClaimMapping(string claimTypeUri, string claimTypeKey, string searchResultField)
            : base(claimTypeUri, claimTypeKey)
        {
            SearchResultField = searchResultField;
        }
    }
}
