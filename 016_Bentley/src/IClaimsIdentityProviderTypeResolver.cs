using System;

namespace Bentley
{
    public interface IClaimsIdentityProviderTypeResolver
    {
        /// <summary>
        /// Returns the type of security token based on the 'securityToken' and 'isToken' parameters
        /// </summary>
        /// <param name="securityToken">SecurityToken/Issuer value.</param>
        /// <param name="isToken">If the 'securityToken' is a honest to goodness token, or is it an issuer (IDP) endpoint.</param>
        /// <returns>Type of claims identity provider</returns>
        IClaimsIdentityProviderType GetClaimsIdentityProviderType(string securityToken, bool isToken);
    }
}
