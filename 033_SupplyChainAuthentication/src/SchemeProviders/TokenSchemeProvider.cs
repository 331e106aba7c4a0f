/*
 * A fixed scheme provider that always answers with the Token scheme name.
 */
namespace SupplyChain.Authentication.SchemeProviders {
    public class TokenSchemeProvider : FixedSchemeProvider {
        public TokenSchemeProvider() : base( AuthenticationSchemes.Token ) { }
    }
}
