namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Contains constants for a claims provider identity provider.
    /// </summary>
    public static class ClaimsIdentityProviderConstants
    {
        /// <summary>
        /// Gets the Bentley IMS claims identity provider type name.
        /// </summary>
        public const string BentleyImsClaimsIdentityProviderTypeName = "Bentley IMS";
    }
}
