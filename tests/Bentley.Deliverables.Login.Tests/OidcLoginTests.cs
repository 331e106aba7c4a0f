/*
 * Runs OidcLogin against a local sign-in service kept in a static field. That makes it start once
 * per process and registers its address with FeatureConfiguration before anything reads the
 * feature settings. SignInService answers the address lookup, OpenID discovery, key set, token and
 * user-info endpoints. The token endpoint accepts or refuses a refresh grant through
 * s_refreshTokenValid, which each test assigns before signing in because the field is shared. The
 * first test uses the shared OidcLogin.Instance; the second builds its own OidcLogin on an
 * OidcClient pointed at the local authority.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Tests;
using Xunit;

namespace Bentley.Deliverables.Login.Tests
{
    [Collection("sign-in service")]
    public class OidcLoginTests
    {
        // One sign-in service for the process: the service container (and the discovery address in it) is made once.
        private static readonly LocalHttpServer s_server = Start();
        /// <summary>
        /// Refuses every refresh token by default. Respond reads this field on each request, so a
        /// test changes the answer by assigning a new function.
        /// </summary>
        private static Func<string, bool> s_refreshTokenValid = body => false;

        /// <summary>Starts the local sign-in and discovery service before the service container is made.</summary>
        internal static void EnsureSignInService()
        {
            // Touching s_server forces the static initializer to run, which starts the service and
            // registers its address; the assertion just gives that access a use.
            Assert.NotNull(s_server);
        }

        private static LocalHttpServer Start()
        {
            var server = new LocalHttpServer();
            server.Respond = r => SignInService(server, r, s_refreshTokenValid);
            // The feature settings are replaced so that the Buddi Uri lookup points at the local
            // server.
            FeatureConfiguration.Register(new Settings { BuddiUri = server.BaseUri.AbsoluteUri });
            return server;
        }

        private class Settings : RegistryConfigHarvester
        {
            public string BuddiUri;

            public override object GetRegistryValue(string path, string setting, object defaultValue)
            {
                // Only the Uri setting under a path ending in \Features\Buddi\ is overridden;
                // every other lookup gets its default.
                return path.EndsWith(@"\Features\Buddi\") && setting == "Uri" ? BuddiUri : defaultValue;
            }
        }

        /// <summary>The sign-in service: discovery, keys, token (refresh grant) and user info, under /ims.</summary>
        private static Tuple<int, string> SignInService(LocalHttpServer server, LocalHttpServer.Request r, Func<string, bool> refreshTokenValid)
        {
            string ims = server.BaseUri + "ims";
            // The query is cut off before matching, so only the path picks the answer; the lookup
            // case reads the full path to see which URL was asked for.
            switch (r.Path.Split('?')[0])
            {
                case "/WebService/GetUrl":
                    // A lookup naming IMSOpenID gets the /ims authority; any other name gets the
                    // portal address under portal/.
                    return Tuple.Create(200, LocalHttpServer.BuddiAnswer(r.Path.Contains("url=IMSOpenID") ? ims : server.BaseUri + "portal/"));
                case "/ims/.well-known/openid-configuration":
                    // Discovery puts the issuer and every endpoint under the /ims authority, so
                    // the client sends its token and user-info calls back to this server.
                    return Tuple.Create(200, $@"{{""issuer"":""{ims}"",""authorization_endpoint"":""{ims}/connect/authorize"",""token_endpoint"":""{ims}/connect/token"",""userinfo_endpoint"":""{ims}/connect/userinfo"",""jwks_uri"":""{ims}/.well-known/jwks""}}");
                case "/ims/.well-known/jwks":
                    return Tuple.Create(200, @"{""keys"":[{""kty"":""RSA"",""kid"":""k1"",""use"":""sig"",""alg"":""RS256"",""n"":""0vx7agoebGcQSuuPiLJXZptN9nndrQmbXEps2aiAFbWhM78LhWx4cbbfAAtVT86zwu1RK7aPFFxuhDR1L6tSoc_BJECPebWKRXjBZCiFV4n3oknjhMstn64tZ_2W-5JsGY4Hc5n9yBXArwl93lqt7_RN5w6Cf0h4QyQ5v-65YGjQR0_FDW2QvzqY368QQMicAtaSqzs8KJZgnYb9c7d0zgdAZHzu6qMQvRL5hajrn1n91CbOpbISD08qNLyrdkt-bFTWhAI4vMQFh6WeZu0fM4lFd2NcRwr3XPksINHaQ-G_xBniIqbw0Ls1jF44-csFCur-kEgU8awapJzKnqDKgw"",""e"":""AQAB""}]}");
                case "/ims/connect/token":
                    // The form body of the token request goes to the predicate. It chooses between
                    // a fresh token pair and a 400 with invalid_grant.
                    return refreshTokenValid(r.Body)
                        ? Tuple.Create(200, @"{""access_token"":""access-2"",""refresh_token"":""refresh-2"",""token_type"":""Bearer"",""expires_in"":3600}")
                        : Tuple.Create(400, @"{""error"":""invalid_grant""}");
                case "/ims/connect/userinfo":
                    // User info is answered only for the access token this service issues. The
                    // email is padded with spaces, and the first test expects them removed.
                    return r.Headers["Authorization"] == "Bearer access-2"
                        ? Tuple.Create(200, @"{""sub"":""user-7"",""email"":"" user7@example.test "",""auth_time"":1700000000}")
                        : Tuple.Create(401, "");
                default:
                    return Tuple.Create(404, "");
            }
        }

        [Fact]
        public async Task TheSavedRefreshTokenSignsInSilentlyAndTheNewOneIsSavedThenLogoutForgetsIt()
        {
            var server = s_server;
            {
                // Accepts both the saved token and the one issued in its place, so a later refresh
                // would succeed as well.
                s_refreshTokenValid = body => body.Contains("refresh_token=refresh-1") || body.Contains("refresh_token=refresh-2");
                var cache = new TokenRegistryCache();
                cache.SaveRefreshToken("refresh-1");
                var login = OidcLogin.Instance;
                SavedToken signedIn = null;
                // Captures the token passed to OnLogin so it can be checked to be the very object
                // held in SavedToken.
                login.OnLogin += (s, e) => signedIn = e.SavedToken;

                Assert.True(await login.TryLoginRefreshToken());

                Assert.Same(signedIn, login.SavedToken);
                Assert.Equal("access-2", login.SavedToken.AccessToken);
                Assert.Equal("user-7", login.SavedToken.UserId);
                Assert.Equal("user7@example.test", login.SavedToken.Email);
                // The refresh token returned by the service replaces the saved one in the cache.
                Assert.Equal("refresh-2", cache.GetRefreshToken());
                Assert.True(login.IsLoggedIn);

                // Logout clears both the in-memory token and the cached refresh token. The next
                // silent sign-in then has nothing to send and returns false.
                login.Logout();
                Assert.Null(login.SavedToken);
                Assert.Null(cache.GetRefreshToken());
                Assert.False(await login.TryLoginRefreshToken());
            }
        }

        [Fact]
        public async Task ARefusedRefreshTokenIsDeletedAndNobodyIsSignedIn()
        {
            var server = s_server;
            {
                s_refreshTokenValid = body => false;
                var cache = new TokenRegistryCache();
                cache.SaveRefreshToken("refresh-old");
                // A separate OidcLogin with its own client and cache, so the shared instance is
                // left alone.
                var login = new OidcLogin(new IdentityModel.OidcClient.OidcClient(new IdentityModel.OidcClient.OidcClientOptions
                {
                    Authority = server.BaseUri + "ims",
                    ClientId = OIDCLoginDetails.ClientId,
                    RedirectUri = OIDCLoginDetails.RedirectUri,
                    Scope = OIDCLoginDetails.Scope,
                }), cache);

                Assert.False(await login.TryLoginRefreshToken());

                Assert.Null(login.SavedToken);
                Assert.Null(cache.GetRefreshToken());
                // The refused token really was sent to the token endpoint, so the false result
                // comes from the refusal and not from a skipped call.
                Assert.Contains(server.Requests, r => r.Path == "/ims/connect/token" && r.Body.Contains("refresh_token=refresh-old"));
            }
        }
    }
}
