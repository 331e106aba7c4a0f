namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines an object providing service identity tokens.
    /// </summary>
    public interface IServiceIdentityTokenProvider
    {
        /// <summary>
        /// Gets the token.
        /// </summary>
        /// <returns>A token.</returns>
        string GetToken();

        /// <summary>
        /// Gets the token as a Base 64 encoded string.
        /// </summary>
        /// <returns>A token.</returns>
        string GetTokenBase64();
    }
}
