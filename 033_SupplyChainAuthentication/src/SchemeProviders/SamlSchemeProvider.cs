/*
 * A fixed scheme provider that always answers with the SAML scheme name.
 */
namespace SupplyChain.Authentication.SchemeProviders {
    public class SamlSchemeProvider : FixedSchemeProvider {
        public SamlSchemeProvider() : base( AuthenticationSchemes.Saml ) { }
    }
}
