/*
 * Turns a scope into the key under which caching providers store its token.
 */
namespace SupplyChain.Authentication.TokenCacheKeyProviders {
    public interface ITokenCacheKeyProvider {
        string GetCacheKey(string scope);
    }
}
