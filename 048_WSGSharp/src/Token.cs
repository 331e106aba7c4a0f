/*
 * Obtains a SAML security token for a service address and hands it out as header text, prefixed
 * with "Token " by Base64. The token comes from posting Basic-authenticated credentials to an STS
 * endpoint under ImsAddress. GetTokenAsync keeps one shared creation task that all callers await.
 * It starts a new task under a lock when the current one faulted, was cancelled or yields a token
 * with under five minutes left. CreateTokenAsync wraps the HTTP request in a Polly retry policy. A
 * static delegate, once set, replaces this whole flow in PlainBase64 for every instance.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Bentley.Bts.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Polly;
using WSGSharp.Authentication;
using WSGSharp.Helper;

namespace WSGSharp
{
    [Obsolete("Use AuthenticationHandler (AddSamlServiceIdentityAuthenticationHandler extension) or CachingImsTokenProvider<ServiceIdentityImsTokenProvider> from SupplyChain.Authentication nuget")]
    public class Token : IToken
    {
        /// <summary>
        /// Shared by all instances; when non-null, PlainBase64 returns its result and no STS
        /// request is made.
        /// </summary>
        private static DelegatedToken s_tokenDelegate;

        /// <summary>
        /// Static, so the HttpClient created for each token request of every instance uses this one
        /// handler.
        /// </summary>
        public static HttpClientHandler DefaultHttpClientHandler { get; set; } = new HttpClientHandler();

        public Uri ImsAddress { private get; set; }
        public string Username { private get; set; }
        public string Password { private get; set; }

        /// <summary>
        /// Static, so it applies to requests from all instances; null leaves Lifetime out of the
        /// request payload.
        /// </summary>
        public static int? TokenLifetimeInMinutes { private get; set; }

        private readonly Uri m_baseAddress;

        /// <summary>
        /// A cached token is replaced once it has less than this margin of validity left.
        /// </summary>
        private readonly TimeSpan m_tokenExpirationBuffer = new TimeSpan(0, 5, 0);

        /// <summary>
        /// Latest token creation task; it is read without the lock and replaced only inside it.
        /// </summary>
        private Task<IAuthenticationToken> m_refreshSecurityTokenTask;
        private object m_refreshSecurityTokenLock = new object();
        public Token(Uri baseAddress)
        {
            m_baseAddress = baseAddress;
        }

        public static DelegatedToken TokenDelegate { set => s_tokenDelegate = value; }
        internal static string CurrentUserToken(bool addSchema) => s_tokenDelegate?.Invoke(addSchema);
        public string Base64 => "Token " + PlainBase64;
        public string PlainBase64
        {
            get
            {
                // With no delegate set, the caller blocks until the async fetch has finished.
                return s_tokenDelegate != null
                    ? s_tokenDelegate(false)
                    : AsyncBridge.Await(GetTokenBase64Async);
            }
        }

        /// <summary>
        /// Reads a SAML token from its XML.
        /// </summary>
        public static System.IdentityModel.Tokens.SecurityToken DeserializeSamlToken(string tokenXml) => SecurityTokenSerializer.Deserialize(tokenXml);

        public async Task<string> GetTokenBase64Async()
        {
            var token = await GetTokenAsync().ConfigureAwait(false);
            return token.Base64;
        }

        public async Task<IAuthenticationToken> GetTokenAsync()
        {
            // On the first call a double-checked lock makes concurrent first callers share one
            // creation task.
            if (m_refreshSecurityTokenTask == null)
            {
                lock (m_refreshSecurityTokenLock)
                {
                    if (m_refreshSecurityTokenTask == null)
                    {
                        m_refreshSecurityTokenTask = Task.Run(CreateTokenAsync);
                    }
                }

                return await m_refreshSecurityTokenTask.ConfigureAwait(false);
            }

            var securityTokenTask = m_refreshSecurityTokenTask;
            // A faulted or cancelled task is not awaited here, so its exception is not rethrown;
            // control falls through and a fresh attempt is started.
            if (!securityTokenTask.IsFaulted && !securityTokenTask.IsCanceled)
            {
                var token = await securityTokenTask.ConfigureAwait(false);

                // At time t, a token valid until t plus 4 minutes fails this check and is
                // refreshed, while one valid until t plus 6 minutes is returned.
                if (token.ValidTo >= DateTime.UtcNow + m_tokenExpirationBuffer)
                    return token;
            }

            // Only a caller that still sees the stale task replaces it; callers that lose the race
            // await whichever task won.
            if (m_refreshSecurityTokenTask == securityTokenTask)
            {
                lock (m_refreshSecurityTokenLock)
                {
                    if (m_refreshSecurityTokenTask == securityTokenTask)
                    {
                        m_refreshSecurityTokenTask = Task.Run(CreateTokenAsync);
                    }
                }
            }

            return await m_refreshSecurityTokenTask.ConfigureAwait(false);
        }

        private async Task<IAuthenticationToken> CreateTokenAsync()
        {
            // On any exception, retries up to six times after the first attempt, waiting 2, 4, 8,
            // 16, 32 and 64 seconds, since Polly numbers retries from 1. If the seventh attempt
            // also fails the task faults, and the next GetTokenAsync call starts over.
            return await Policy.Handle<Exception>()
                .WaitAndRetryAsync(6, x => TimeSpan.FromSeconds(Math.Pow(2, x)))
                .ExecuteAsync(CreateTokenImplAsync)
                .ConfigureAwait(false);
        }

        private async Task<IAuthenticationToken> CreateTokenImplAsync()
        {
            // The Basic credentials are the base64 of the UTF-8 text "Username:Password".
            var tokenBase64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(Username + ":" + Password));
            var client = new HttpClient(DefaultHttpClientHandler);
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", tokenBase64);

            // AppliesTo keeps only the scheme, host and port of the base address, so every path on
            // one host requests the same audience.
            var payload = new JObject
            {
                {"AppliesTo", m_baseAddress.GetLeftPart(UriPartial.Authority)},
                {"RequestType", "http://schemas.microsoft.com/idfx/requesttype/issue"},
                {"KeyType", "http://schemas.microsoft.com/idfx/keytype/symmetric"},
            };
            if (TokenLifetimeInMinutes != null)
                payload["Lifetime"] = TokenLifetimeInMinutes.ToString();

            // Standard Uri resolution replaces the last path segment of ImsAddress unless that
            // address ends with a slash.
            var stsUri = new Uri(ImsAddress, "rest/ActiveSTSService/json/IssueEx");
            var response = await client.PostAsJsonAsync(stsUri, payload).ConfigureAwait(false);
            var content = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            // The body must be a JSON object whose RequestedSecurityToken value is the token XML
            // that is then deserialized.
            var requestSecurityResponse = JObject.Parse(content);
            var token = requestSecurityResponse["RequestedSecurityToken"].ToString();

            return new AuthenticationToken(SecurityTokenSerializer.Deserialize(token));
        }

        /// <summary>
        /// Returns the current token text; PlainBase64 calls it with false, and CurrentUserToken
        /// forwards the caller's choice.
        /// </summary>
        public delegate string DelegatedToken(bool addSchema = true);
    }
}
