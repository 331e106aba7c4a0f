/*
 * Uses the scope unchanged as the key, so cache entries differ only by scope.
 */
namespace SupplyChain.Authentication.TokenCacheKeyProviders {
    public class ImsTokenCacheKeyProvider : ITokenCacheKeyProvider {
        public string GetCacheKey( string scope ) {
            return scope;
        }
    }
}
