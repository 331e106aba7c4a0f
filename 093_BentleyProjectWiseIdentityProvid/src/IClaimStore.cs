namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Defines an object that collects claims.
    /// </summary>
    public interface IClaimStore
    {
        /// <summary>
        /// Adds a claim with the specified name and value.
        /// </summary>
        /// <param name="name">The claim name.</param>
        /// <param name="value">The claim value.</param>
        void AddClaim(string name, string value);
    }
}
