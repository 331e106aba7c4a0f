/*
 * Validates a security token through a new CoreClaimsIdentityProvider, wrapping the caller's
 * identity pointer in a ClaimStore so the validated claims are written there.
 */
using System.Security.Claims;
using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley
{
    public class GeneralClaimsIdentityProvider : IClaimsIdentityProvider, IClaimsIdentityProviderType
    {
        public unsafe bool ValidateSecurityToken(string securityToken, IClaimsIdentity* claimsIdentity)
        {
            return new CoreClaimsIdentityProvider().ValidateSecurityToken(securityToken, new ClaimStore(claimsIdentity, false));
        }
    }
}
