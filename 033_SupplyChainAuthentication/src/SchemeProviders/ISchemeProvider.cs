/*
 * Maps a token scope to the name of the authentication scheme to use with it.
 */
namespace SupplyChain.Authentication.SchemeProviders {
    public interface ISchemeProvider {
        string GetScheme(string scope);
    }
}
