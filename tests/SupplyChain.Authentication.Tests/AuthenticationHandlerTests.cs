/*
 * Tests the message handler that AddOidcClientCredentialsAuthenticationHandler adds to the named
 * "service" HttpClient. The constructor points discovery, the token provider's HttpClient and the
 * "service" client at one shared LocalHandler, so token requests and service calls all reach it.
 * Its fields record the Authorization header of each service call and the number of tokens issued.
 * Each test sends requests through Get and then compares that header sequence and the token count.
 * xUnit builds a new test class instance for each test, so every test starts with a fresh
 * LocalHandler and service provider.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using IdentityModel.Client;
using Microsoft.Extensions.DependencyInjection;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Extensions.Caching.Accessibility;
using Xunit;

namespace SupplyChain.Authentication.Tests
{
    // Answers in the test's place: the OIDC authority (discovery, keys, client-credentials tokens t1, t2, ...; none when
    // it refuses the client)
    // and the service called, which refuses the tokens in Refused with 401.
    class LocalHandler : HttpMessageHandler
    {
        /// <summary>
        /// Holds the Authorization header of each service call, in order, with null for a call sent
        /// without one. Adds are locked because calls may arrive on different threads.
        /// </summary>
        public readonly List<string> Authorizations = new List<string>();
        public readonly HashSet<string> Refused = new HashSet<string>();
        /// <summary>
        /// Counts the tokens handed out and numbers the next one through Interlocked.Increment, so
        /// the first token is "t1" and the second is "t2".
        /// </summary>
        public int TokensIssued;
        public bool RefuseClient;

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var path = request.RequestUri.AbsolutePath;
            string json = null;
            // This check comes before the path switch, so a refused client gets a 400
            // invalid_client reply instead of a token.
            if (path == "/connect/token" && RefuseClient)
                return Task.FromResult(new HttpResponseMessage(HttpStatusCode.BadRequest) { Content = new StringContent("{\"error\":\"invalid_client\"}", Encoding.UTF8, "application/json") });
            if (path == "/.well-known/openid-configuration")
                json = "{\"issuer\":\"https://idp.test\",\"token_endpoint\":\"https://idp.test/connect/token\",\"jwks_uri\":\"https://idp.test/jwks\"}";
            else if (path == "/jwks")
                json = "{\"keys\":[]}";
            else if (path == "/connect/token")
                json = "{\"access_token\":\"t" + Interlocked.Increment(ref TokensIssued) + "\",\"token_type\":\"Bearer\",\"expires_in\":3600}";
            if (json != null)
                return Task.FromResult(new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(json, Encoding.UTF8, "application/json") });

            // A path not answered above counts as a call to the service.
            var auth = request.Headers.Authorization?.ToString();
            lock (Authorizations) Authorizations.Add(auth);
            var refused = auth != null && Refused.Contains(auth);
            return Task.FromResult(new HttpResponseMessage(refused ? HttpStatusCode.Unauthorized : HttpStatusCode.OK));
        }
    }

    public class AuthenticationHandlerTests
    {
        readonly LocalHandler _local = new LocalHandler();
        readonly HttpClient _client;

        public AuthenticationHandlerTests()
        {
            var services = new ServiceCollection();
            services.AddDistributedMemoryCache();
            services.AddCacheAccessorBuilder();
            // Discovery also goes through LocalHandler, so the provider finds the token endpoint
            // without a network.
            services.AddSingleton<IDiscoveryCache>(new DiscoveryCache("https://idp.test", () => new HttpMessageInvoker(_local)));
            services.AddOidcClientCredentialsTokenProvider(o => { o.Id = "client"; o.Secret = "secret"; }, o => { }, "https://idp.test");
            // The token provider's typed client sends its token requests to the same LocalHandler.
            services.AddHttpClient<ClientCredentialsTokenProvider>().ConfigurePrimaryHttpMessageHandler(() => _local);
            services.AddHttpClient("service")
                .AddOidcClientCredentialsAuthenticationHandler("items.read")
                .ConfigurePrimaryHttpMessageHandler(() => _local);
            _client = services.BuildServiceProvider().GetRequiredService<IHttpClientFactory>().CreateClient("service");
        }

        /// <summary>
        /// Blocks on Result, so any failure from the handler arrives wrapped in an
        /// AggregateException.
        /// </summary>
        HttpStatusCode Get(AuthenticationHeaderValue authorization = null)
        {
            var request = new HttpRequestMessage(HttpMethod.Get, "https://service.test/items");
            request.Headers.Authorization = authorization;
            return _client.SendAsync(request).Result.StatusCode;
        }

        [Fact]
        public void SetsTheTokenAndRetriesOnceWithAFreshOneOn401()
        {
            _local.Refused.Add("Bearer t1");

            // The first call sends t1, which is refused with 401, so the handler gets t2 and
            // retries with it. The second call reuses t2 without a new token request, which gives
            // three headers and two tokens.
            Assert.Equal(HttpStatusCode.OK, Get());
            Assert.Equal(HttpStatusCode.OK, Get());

            Assert.Equal(new[] { "Bearer t1", "Bearer t2", "Bearer t2" }, _local.Authorizations);
            Assert.Equal(2, _local.TokensIssued);
        }

        [Fact]
        public void KeepsAGivenHeaderAndGivesUpAfterOneRetry()
        {
            // A header the caller sets is sent unchanged, and no token is requested for it.
            Assert.Equal(HttpStatusCode.OK, Get(new AuthenticationHeaderValue("Basic", "abc")));
            Assert.Equal(0, _local.TokensIssued);

            _local.Refused.Add("Bearer t1");
            _local.Refused.Add("Bearer t2");
            // t1 and t2 are both refused, so after one retry the 401 goes back to the caller; no
            // third token is requested.
            Assert.Equal(HttpStatusCode.Unauthorized, Get());
            Assert.Equal(new[] { "Basic abc", "Bearer t1", "Bearer t2" }, _local.Authorizations);
        }

        [Fact]
        public void ARefusedClientFailsTheCallInsteadOfSendingItWithoutCredentials()
        {
            _local.RefuseClient = true;

            // The token failure surfaces as TokenResponseException, and the empty Authorizations
            // list shows no service call was made.
            var error = Assert.Throws<AggregateException>(() => Get());
            Assert.IsType<TokenResponseException>(error.GetBaseException());
            Assert.Empty(_local.Authorizations);
        }
    }
}
