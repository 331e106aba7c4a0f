namespace Bentley
{
    public partial class ClaimsIdentityProviderTypeResolver
    {
        /// <summary>
        /// Returns the type of Claims Identity Provider based on a security token.
        /// </summary>
        /// <param name="securityToken"></param>
        /// <returns></returns>
        public IClaimsIdentityProviderType GetClaimsIdentityProviderType(string securityToken)
        {
            return GetClaimsIdentityProviderType(securityToken, true);
        }

        /// <summary>
        /// Returns the type of Claims Identity Provider based on an issuer endpoint.
        /// </summary>
        /// <param name="issuer"></param>
        /// <returns></returns>
        public IClaimsIdentityProviderType GetClaimsIdentityProviderTypeFromIssuer(string issuer)
        {
            return GetClaimsIdentityProviderType(issuer, false);
        }
    }
}
