using System.Security.Claims;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley
{
    public class ImsClaimsIdentityProvider : IClaimsIdentityProvider
    {
        public bool ValidateSecurityToken(string securityToken, IClaimsIdentity claimsIdentity)
        {
            return new ImsBasedClaimsIdentityProvider().ValidateSecurityToken(securityToken, new ClaimStore(claimsIdentity, false));
        }
    }
}
