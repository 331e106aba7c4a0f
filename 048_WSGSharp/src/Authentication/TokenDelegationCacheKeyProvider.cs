using System;
using System.Security.Cryptography;
using System.Text;
using SupplyChain.Authentication.TokenCacheKeyProviders;

namespace WSGSharp.Authentication
{
    /// <summary>
    /// Cache key of a delegated token: the scope and the user whose token was delegated.
    /// </summary>
    public class TokenDelegationCacheKeyProvider : ITokenCacheKeyProvider
    {
        private const string c_cacheKeyPrefix = "OidcTokenDelegation:";

        public string GetCacheKey(string scope)
        {
            var userToken = WSGSharp.Token.CurrentUserToken(false) ?? string.Empty;
            using (var sha = SHA256.Create())
            {
                return c_cacheKeyPrefix + scope + ":" + Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(userToken)));
            }
        }
    }
}
