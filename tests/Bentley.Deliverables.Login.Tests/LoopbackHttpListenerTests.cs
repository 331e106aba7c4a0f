/*
 * Tests LoopbackHttpListener, the local HTTP endpoint that receives the browser's sign-in
 * redirect. Redirect waits for the next request on the listener and sends a GET for a query under
 * /oidc-signin/. When the request is taken, it answers the request's login-result callback with
 * the given result, and the HTTP response then shows where the browser is sent. A request for any
 * other path must get 404 and leave the wait pending.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading.Tasks;
using IdentityModel.OidcClient;
using Xunit;

namespace Bentley.Deliverables.Login.Tests
{
    [Collection("sign-in service")]
    public class LoopbackHttpListenerTests
    {
        /// <summary>
        /// Gets a free port by binding to port 0, reading the port the OS chose and releasing it
        /// for the listener to take.
        /// </summary>
        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        private static async Task<HttpResponseMessage> Redirect(int port, string query, Func<LoginResult> result)
        {
            // The first test calls this twice on one port and later disposes the listener through
            // GetOrCreate(port) with the same port.
            var listener = LoopbackHttpListener.GetOrCreate(port, "oidc-signin");
            // ExecuteSynchronously runs the continuation on the thread that completes the wait, so
            // the result is set straight away rather than after a later hop to the thread pool.
            var next = listener.WaitForNextRequestAsync(30).ContinueWith(t =>
            {
                var processed = new TaskCompletionSource<LoginResult>();
                t.Result.LoginResponseProcessedCallbacks.Add(processed);
                processed.SetResult(result());
                return t.Result;
            }, TaskContinuationOptions.ExecuteSynchronously);

            // Redirects are not followed, so the 301 and its Location header are what the caller
            // receives.
            using (var client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }))
            {
                var response = await client.GetAsync($"http://localhost:{port}/oidc-signin/{query}");
                // The listener hands on the query exactly as sent, leading '?' included.
                Assert.Equal(query, (await next).LoginResponseString);
                return response;
            }
        }

        [Fact]
        public async Task TheSignInRedirectIsHandedOnAndTheBrowserSentToThePortalsLandingPage()
        {
            OidcLoginTests.EnsureSignInService();
            int port = FreePort();
            var ok = await Redirect(port, "?code=c1&state=s1", () => new LoginResult());
            // A successful result sends the browser, by 301, to the portal's AfterLoginLanding
            // page with success=true.
            Assert.Equal(HttpStatusCode.MovedPermanently, ok.StatusCode);
            Assert.EndsWith("PwePlugin/AfterLoginLanding?success=true", ok.Headers.Location.AbsoluteUri);

            // A LoginResult built with an error string yields success=false and that error in the
            // landing URL.
            var failed = await Redirect(port, "?error=access_denied", () => new LoginResult("access_denied"));
            Assert.Equal(HttpStatusCode.MovedPermanently, failed.StatusCode);
            Assert.EndsWith("AfterLoginLanding?success=false&error=access_denied", failed.Headers.Location.AbsoluteUri);
            LoopbackHttpListener.GetOrCreate(port).Dispose();
        }

        [Fact]
        public async Task ARequestForAnotherPathIsNotFoundAndNotTakenForTheSignInRedirect()
        {
            OidcLoginTests.EnsureSignInService();
            int port = FreePort();
            var listener = LoopbackHttpListener.GetOrCreate(port, "oidc-signin");
            var next = listener.WaitForNextRequestAsync(30);

            using (var client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }))
            {
                Assert.Equal(HttpStatusCode.NotFound, (await client.GetAsync($"http://localhost:{port}/favicon.ico")).StatusCode);
            }
            // The pending wait shows that the 404 request was not taken as the sign-in redirect.
            Assert.False(next.IsCompleted);
            listener.Dispose();
        }
    }
}
