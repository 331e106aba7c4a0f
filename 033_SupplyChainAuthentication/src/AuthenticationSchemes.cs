/*
 * Scheme names returned by the scheme providers; Token and Bearer equal their member names.
 */
namespace SupplyChain.Authentication {
    public static class AuthenticationSchemes {
        public const string Saml = "SAML";
        public const string Token = nameof( Token );
        public const string Bearer = nameof( Bearer );
    }
}
