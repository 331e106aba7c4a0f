/*
 * Extends claim retrieval for IMS issuers that have a search API URL. After the configured claim
 * mappings are copied, those users also receive their group names and IDs. The base RetrieveClaims
 * runs first, and the search API is called with the raw token only if that step succeeds.
 */
using System;
using System.Collections.Generic;
using System.IdentityModel.Configuration;
using System.IdentityModel.Tokens;
using System.Security.Claims;
using System.Text;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class ImsBasedClaimsIdentityProvider : CoreClaimsIdentityProvider
    {
        protected override bool RetrieveClaims(string tokenString, ClaimsIdentity claimsIdentity, IClaimStore claimStore, bool retrieveIssuer, ITrustedIssuer ti)
        {
            bool retrievedClaims = base.RetrieveClaims(tokenString, claimsIdentity, claimStore, retrieveIssuer, ti);
            // A false base result, e.g. from a null identity or claim store, stops the group
            // lookup.
            if (!retrievedClaims)
                return false;

            ImsTrustedIssuer imsTrustedIssuer = ti as ImsTrustedIssuer;

            if (imsTrustedIssuer != null && claimStore != null)
            {

                // See if we should retrieve the groups
                if (!String.IsNullOrEmpty(imsTrustedIssuer.SearchApiUrl))
                {
                    // The issuer's configured Timeout is passed through to the search call.
                    return RetrieveGroups(tokenString, imsTrustedIssuer.SearchApiUrl, imsTrustedIssuer.Timeout, claimStore);
                }
            }
            return true;
        }

        private bool RetrieveGroups(string tokenString, string searchApiUrl, int timeout, IClaimStore claimStore)
        {
            // The token text is encoded as UTF-8 bytes and then as Base64 before it is sent.
            String tokenAsBase64String = Convert.ToBase64String(Encoding.UTF8.GetBytes(tokenString));
            List<UserGroup> userGroups = ImsSearchApiProvider.GetUserGroups(searchApiUrl, tokenAsBase64String, timeout);
            // Each group adds one Group and one GroupId claim, so three groups add six claims.
            // Exceptions from GetUserGroups are not caught here.
            foreach (UserGroup userGroup in userGroups)
            {
                claimStore.AddClaim("Group", userGroup.GroupName);
                claimStore.AddClaim("GroupId", userGroup.GroupId);
            }

            return true;
        }
    }
}
