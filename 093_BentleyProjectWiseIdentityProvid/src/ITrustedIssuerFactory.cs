namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Factory method interface for creating specific ITrustedIssuer type.
    /// </summary>
    public interface ITrustedIssuerFactory
    {
        /// <summary>
        /// Creates a new instance of <see cref="ITrustedIssuer"/>.
        /// </summary>
        /// <returns>New instance of ITrustedIssuer.</returns>
        ITrustedIssuer CreateTrustedIssuer();
    }
}
