namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class responsibility is to create specific type implementations of ITrustedIssuer.
    /// </summary>
    public class ImsTrustedIssuerFactory : ITrustedIssuerFactory
    {
        /// <summary>
        /// Creates a new instance of <see cref="ITrustedIssuer"/>.
        /// </summary>
        /// <returns>New instance of ITrustedIssuer.</returns>
        public ITrustedIssuer CreateTrustedIssuer()
        {
            return new ImsTrustedIssuer();
        }
    }
}
