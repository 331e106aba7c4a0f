/*
 * Scopes that start with http, in any letter case, get Token and all others get Bearer, so a URI
 * scope yields Token and api.read yields Bearer.
 */
using System;

namespace SupplyChain.Authentication.SchemeProviders {
    public class ScopeSchemeProvider : ISchemeProvider {
        public string GetScheme(string scope) {
            return scope.StartsWith( "http", StringComparison.OrdinalIgnoreCase ) ? AuthenticationSchemes.Token : AuthenticationSchemes.Bearer;
        }
    }
}
