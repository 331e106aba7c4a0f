namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines an object that can create trusted issuer objects.
    /// </summary>
    public interface ITrustedIssuerFactory
    {
        /// <summary>
        /// Creates the trusted issuer.
        /// </summary>
        /// <returns>A trusted issuer.</returns>
        ITrustedIssuer CreateTrustedIssuer();
    }
}
