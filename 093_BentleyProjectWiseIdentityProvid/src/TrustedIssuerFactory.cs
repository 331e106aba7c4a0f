namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class creates plain <see cref="TrustedIssuer"/> implementations of ITrustedIssuer.
    /// </summary>
    public class TrustedIssuerFactory : ITrustedIssuerFactory
    {
        /// <summary>
        /// Creates a new instance of <see cref="ITrustedIssuer"/>.
        /// </summary>
        /// <returns>New instance of ITrustedIssuer.</returns>
        public ITrustedIssuer CreateTrustedIssuer()
        {
            return new TrustedIssuer();
        }
    }
}
