/*
 * Checks the OpenID Connect discovery helper that the native module uses, reaching it through
 * reflection. Authority starts a LocalServer that serves a discovery document at the well-known
 * path and an empty key set for any other path. The tests then check caching and issuer-name
 * handling against the server's request log.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.ProjectWise.IdentityProviderRP.Core.Tests;
using IdentityModel.Client;
using Xunit;

namespace Bentley.ProjectWise.IdentityProviderRP.Tests
{
    public class OidcDiscoveryTests
    {
        // OIDCDicovery is internal: the native module calls it.
        static DiscoveryDocumentResponse Get(string authority, bool alternativeIssuer, List<string> alternativeEndpoints)
        {
            // The type is looked up by name in the assembly that holds ClaimStore, so renaming it
            // or Get fails only at run time.
            return (DiscoveryDocumentResponse)typeof(Bentley.ClaimStore).Assembly.GetType("Bentley.OIDCDicovery")
                .GetMethod("Get", BindingFlags.Public | BindingFlags.Static)
                .Invoke(null, new object[] { authority, alternativeIssuer, alternativeEndpoints });
        }

        static LocalServer Authority(string issuer = null)
        {
            // server is declared first so the handler can read server.Url; the handler runs only
            // on requests, which come after the constructor has returned and the variable is set.
            LocalServer server = null;
            server = new LocalServer(request => request.Url.AbsolutePath == "/.well-known/openid-configuration"
                ? Tuple.Create(200, "{\"issuer\":\"" + (issuer ?? server.Url.TrimEnd('/')) + "\",\"jwks_uri\":\"" + server.Url + "jwks\","
                    + "\"userinfo_endpoint\":\"" + server.Url + "userinfo\"}")
                : Tuple.Create(200, "{\"keys\":[]}"));
            return server;
        }

        [Fact]
        public void TheDiscoveryDocumentIsFetchedOnceAndThenTakenFromTheCache()
        {
            using (var server = Authority())
            {
                string authority = server.Url.TrimEnd('/');
                var first = Get(authority, false, new List<string> { "https://a.test", "https://b.test" });
                int requests = server.Requests.Count;
                // The same authority with the same endpoints in another order hits the cache: the
                // same response object and no new request. A different list gets a new object, so
                // the list's contents, not their order, are part of the cache key.
                var second = Get(authority, false, new List<string> { "https://b.test", "https://a.test" });

                Assert.Equal(server.Url + "userinfo", first.UserInfoEndpoint);
                Assert.Same(first, second);
                Assert.Equal(requests, server.Requests.Count);
                Assert.NotSame(first, Get(authority, false, new List<string> { "https://a.test" }));
            }
        }

        [Fact]
        public void AnotherIssuerNameIsRefusedUnlessItIsAllowed()
        {
            using (var server = Authority("https://other.test"))
            {
                string authority = server.Url.TrimEnd('/');
                // An issuer that differs from the authority gives null unless alternativeIssuer is
                // true.
                Assert.Null(Get(authority, false, null));
                Assert.Equal(server.Url + "userinfo", Get(authority, true, null).UserInfoEndpoint);
            }
        }
    }
}
