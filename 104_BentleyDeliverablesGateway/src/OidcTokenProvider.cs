/*
 * Turns the shared OidcLogin session into AuthenticationToken values for the SupplyChain
 * authentication stack. When no session is active, GetTokenAsync first tries a refresh-token login
 * and then falls back to the login window; it throws if both fail. After any success it reads
 * SavedToken. The single instance is created on first access to Instance.
 */
using SupplyChain.Authentication;
using SupplyChain.Authentication.TokenProviders;
using System.Net.Http.Headers;
using System.Net.Http;
using System.Threading.Tasks;
using System.Threading;
using System;
using Bentley.Deliverables.Login;

namespace Bentley.Deliverables.Gateway
{
    internal class OidcTokenProvider : ITokenProvider
    {
        private static OidcTokenProvider s_instance;

        public async Task<AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken)
        {
            if (!OidcLogin.Instance.IsLoggedIn)
            {
                if (await OidcLogin.Instance.TryLoginRefreshToken().ConfigureAwait(false))
                {
                    var savedToken = OidcLogin.Instance.SavedToken;
                    // The token string is the saved token type and access token joined by one
                    // space, and the expiry is carried over unchanged.
                    return new AuthenticationToken(savedToken.TokenType + " " + savedToken.AccessToken, savedToken.AccessTokenExpiration);
                }
                else if (await OidcLogin.Instance.TryLoginWindow().ConfigureAwait(false))
                {
                    var savedToken = OidcLogin.Instance.SavedToken;
                    return new AuthenticationToken(savedToken.TokenType + " " + savedToken.AccessToken, savedToken.AccessTokenExpiration);
                }
                else
                {
                    // Reached only when both the refresh-token login and the interactive login
                    // report failure.
                    throw new Exception("Your authentication has expired, need to relogin");
                }
            }
            var token = OidcLogin.Instance.SavedToken;
            return new AuthenticationToken(token.TokenType + " " + token.AccessToken, token.AccessTokenExpiration);

        }

        public static OidcTokenProvider Instance
        {
            get
            {
                if (s_instance == null)
                {
                    s_instance = new OidcTokenProvider();
                }

                return s_instance;
            }
        }
    }
}
