/*
 * Returns the scheme given at construction for every scope; subclasses fix it to one constant.
 */
namespace SupplyChain.Authentication.SchemeProviders {
    public class FixedSchemeProvider : ISchemeProvider {
        private readonly string m_scheme;
        public FixedSchemeProvider(string scheme) {
            m_scheme = scheme;
        }
        public string GetScheme(string scope) {
            return m_scheme;
        }
    }
}
