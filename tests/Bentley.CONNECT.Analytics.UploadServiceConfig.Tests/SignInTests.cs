/*
 * Tests the sign-in path against a LocalHttpServer. ConnectionTokenRetriever trades an
 * authorization code for a JSON token, and its access token then authorizes a ServiceChannel GET
 * of the profile. A refused code ends in the failure callback. Wait turns these callback-style
 * calls into blocking ones, so the tests can assert on results or exceptions.
 */
using System;
using System.Threading;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using Newtonsoft.Json.Linq;
using Xunit;
using Bentley.CONNECT.Analytics.UploadClient.Tests;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    public class SignInTests
    {
        /// <summary>
        /// Gives the same fixed header for every realm and ignores suspected tokens; Id and
        /// RefreshToken are empty.
        /// </summary>
        private class OneToken : ISecurityTokenProvider, ITokenHeader
        {
            public OneToken(string value) { HeaderValue = value; }
            public string Id => "";
            public string HeaderName => "Authorization";
            public string HeaderValue { get; private set; }
            public string RefreshToken => "";
            public ITokenHeader GetServiceSecurityToken(string serviceRealm) => this;
            public void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken) { }
        }

        /// <summary>
        /// Either callback stores its value and sets the event. After 10 seconds without a callback
        /// the test fails, and an error passed to the failure callback is rethrown here.
        /// </summary>
        private static T Wait<T>(Action<Action<T>, Action<Exception>> start)
        {
            var done = new ManualResetEvent(false);
            T result = default(T);
            Exception error = null;
            start(r => { result = r; done.Set(); }, e => { error = e; done.Set(); });
            Assert.True(done.WaitOne(10000));
            if (error != null) throw error;
            return result;
        }

        [Fact]
        public void CodeIsTradedForATokenAndTheTokenGetsTheProfile()
        {
            // Only the token path yields a token, and only a profile request carrying Bearer acc-9
            // yields a profile; everything else gets 401.
            using (var service = new LocalHttpServer(r => r.Path == "/oauth2/token"
                       ? Tuple.Create(200, "{\"access_token\":\"acc-9\",\"token_type\":\"Bearer\",\"refresh_token\":\"ref-9\"}")
                       : r.Path == "/api/profile" && r.Authorization == "Bearer acc-9"
                           ? Tuple.Create(200, "{\"userName\":\"jane\"}")
                           : Tuple.Create(401, "")))
            {
                // The retriever is given some/path, yet its request must reach /oauth2/token for
                // the token to come back; the dispatcher argument runs each action at once.
                var retriever = new ConnectionTokenRetriever(new Uri(service.BaseUri, "some/path"), action => action());

                JObject token = Wait<JObject>((ok, fail) => retriever.GetToken("code=c1&grant_type=authorization_code", ok, fail));

                Assert.Equal("ref-9", (string)token["refresh_token"]);
                var tokenRequest = service.Requests[0];
                Assert.Equal("POST", tokenRequest.Method);
                Assert.Equal("code=c1&grant_type=authorization_code", tokenRequest.Body);

                var channel = new ServiceChannel(new OneToken("Bearer " + token["access_token"]), service.BaseUri.GetLeftPart(UriPartial.Authority));
                // The cancel handle from ExecAsyncGet goes unused, since Wait blocks until the
                // answer arrives.
                JObject profile = Wait<JObject>((ok, fail) => { Action cancel; channel.ExecAsyncGet(new Uri(service.BaseUri, "api/profile"), ok, fail, out cancel); });
                Assert.Equal("jane", (string)profile["userName"]);
            }
        }

        [Fact]
        public void RefusedCodeEndsInTheErrorPath()
        {
            using (var service = new LocalHttpServer(r => Tuple.Create(400, "{\"error\":\"invalid_grant\"}")))
            {
                var retriever = new ConnectionTokenRetriever(service.BaseUri, action => action());

                Assert.ThrowsAny<Exception>(() => Wait<JObject>((ok, fail) => retriever.GetToken("code=bad", ok, fail)));
            }
        }
    }
}
