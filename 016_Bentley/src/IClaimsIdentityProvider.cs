using System.Net.NetworkInformation;
using System.Security.Claims;
using System.Security.Principal;
using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;

namespace Bentley
{
    public interface IClaimsIdentityProvider
    {
        /// <summary>
        /// Validates the incoming security token, and fills the user's 'claimsIdentity' with their claims
        /// </summary>
        /// <param name="securityToken">ProjectWise Security token</param>
        /// <param name="claimsIdentity">Where the claims will be stored.</param>
        /// <returns>Whether the validation succeeded or not.</returns>
        unsafe bool ValidateSecurityToken(string securityToken, IClaimsIdentity* claimsIdentity);
    }
}
