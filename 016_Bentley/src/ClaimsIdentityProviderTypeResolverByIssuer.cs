using System.IdentityModel.Configuration;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;

namespace Bentley
{
    public partial class ClaimsIdentityProviderTypeResolver : IClaimsIdentityProviderTypeResolver
    {
        /// <summary>
        /// The claims identity provider for the issuer of a token (isToken) or for a named issuer: the IMS one for an
        /// IMS trusted issuer, else the general one; null for an issuer that is not trusted.
        /// </summary>
        public IClaimsIdentityProviderType GetClaimsIdentityProviderType(string securityToken, bool isToken)
        {
            IdentityConfiguration configuration = ConfigurationHelper.GetIdentityConfiguration();
            string issuer = isToken ? TokenHelper.GetTokenAttributes(securityToken, configuration)?.issuer : securityToken;
            var registry = configuration.IssuerNameRegistry as BentleyIssuerNameRegistry;
            ITrustedIssuer trustedIssuer = registry == null || string.IsNullOrEmpty(issuer) ? null : registry.FindTrustedIssuerByName(issuer);
            if (trustedIssuer == null)
                return null;
            if (trustedIssuer is ImsTrustedIssuer)
                return new ImsClaimsIdentityProvider();
            return new GeneralClaimsIdentityProvider();
        }
    }
}
