/*
 * Pairs a claim type URI from a token with the key name configured for it under a trusted issuer's
 * ClaimMappings element.
 */
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class ClaimMapping : IClaimMapping
    {
        public ClaimMapping(string claimTypeUri, string claimTypeKey)
        {
            ClaimTypeUri = claimTypeUri;
            ClaimTypeKey = claimTypeKey;
        }

        public string ClaimTypeUri { get; set; }

        public string ClaimTypeKey { get; set; }
    }
}
