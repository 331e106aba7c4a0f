/*
 * Validates a security token through a new ImsBasedClaimsIdentityProvider, wrapping the caller's
 * identity pointer in a ClaimStore so the validated claims land there.
 */
using System.Security.Claims;
using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley
{
    public class ImsClaimsIdentityProvider : IClaimsIdentityProvider, IClaimsIdentityProviderType
    {
        public unsafe bool ValidateSecurityToken(string securityToken, IClaimsIdentity* claimsIdentity)
        {
            return new ImsBasedClaimsIdentityProvider().ValidateSecurityToken(securityToken, new ClaimStore(claimsIdentity, false));
        }
    }
}
