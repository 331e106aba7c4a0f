/*
 * Two extension methods on HttpMessageInvoker request tokens and are called by
 * ServiceIdentityImsTokenProvider and OidcTokenDelegationProvider. The IMS method posts a JSON
 * body built from four request fields, signs in with basic authentication, and returns the
 * RequestedSecurityToken value from the JSON reply. The assertion method copies the request into
 * an IdentityModel TokenRequest, adds assertion and scope parameters, and sends it through
 * RequestTokenAsync.
 */
using IdentityModel.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Messages = SupplyChain.Authentication.Messages;

namespace SupplyChain.Authentication
{
    public static class HttpClientTokenRequestExtensions
    {
        /// <summary>
        /// DefaultContractResolver leaves property names as declared, so the payload keys stay
        /// PascalCase, e.g. "AppliesTo" rather than "appliesTo".
        /// </summary>
        static readonly JsonSerializerSettings s_settings = new JsonSerializerSettings
        {
            ContractResolver = new DefaultContractResolver()
        };

        /// <summary>
        /// Sends an active sts token request upon ims.
        /// </summary>
        public static async Task<string> RequestImsCredentialsTokenAsync(
            this HttpMessageInvoker client,
            Messages.ActiveStsRequest request,
            CancellationToken cancellationToken = default)
        {
            // This anonymous type will serialize the properties in the right form to use for the active sts request
            var payload = new
            {
                AppliesTo = request.AppliesTo,
                RequestType = request.RequestType,
                KeyType = request.KeyType,
                Lifetime = request.Lifetime
            };

            var jsonPayload = JsonConvert.SerializeObject(payload, s_settings);

            using (var requestMessage = new HttpRequestMessage(HttpMethod.Post, request.Address))
            {
                requestMessage.Content = new StringContent(jsonPayload, Encoding.UTF8, "application/json");
                // The request's username and password go into a Basic Authorization header, not
                // into the JSON body.
                requestMessage.SetBasicAuthentication(request.Username, request.Password);

                using (var response = await client.SendAsync(requestMessage, cancellationToken).ConfigureAwait(false))
                {
                    // EnsureSuccessStatusCode throws on any non-success status, so an error body
                    // is never parsed as a token.
                    var content = await response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().ConfigureAwait(false);
                    var parsed = JObject.Parse(content);

                    // The raw token string is returned unchanged; ServiceIdentityImsTokenProvider
                    // reads its expiry and Base64-encodes it.
                    return (string)parsed["RequestedSecurityToken"];
                }
            }
        }

        /// <summary>
        /// Sends an assertion token request for an authentication token to the token endpoint.
        /// </summary>
        /// <param name="client">The client.</param>
        /// <param name="request">The request.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        public static async Task<TokenResponse> RequestAssertionAsync(
            this HttpMessageInvoker client,
            Messages.AssertionRequest request,
            CancellationToken cancellationToken = default)
        {
            // Clone copies the shared request fields into a new TokenRequest; grant type,
            // assertion and scope are then set on that copy.
            var newtonRequest = request.Clone<TokenRequest>();
            newtonRequest.GrantType = request.GrantType;

            newtonRequest.Parameters.Add("assertion", request.Assertion);
            newtonRequest.Parameters.Add("scope", request.Scope);

            // The TokenResponse comes back without checking IsError, so callers must check it, as
            // OidcTokenDelegationProvider does.
            return await client.RequestTokenAsync(newtonRequest, cancellationToken).ConfigureAwait(false);
        }
    }
}
