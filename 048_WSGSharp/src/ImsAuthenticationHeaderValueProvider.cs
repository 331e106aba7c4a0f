/*
 * Obtains a "Token" authorization header from an IMS service and caches it until the issued token
 * expires. GetAuthenticationHeaderValueAsync reads the cache without locking, and on a miss takes
 * a one-slot semaphore and checks again, so callers that waited reuse a header fetched by the
 * caller ahead of them. GetSecurityTokenAsync posts basic-authenticated JSON to the IssueEx
 * endpoint, takes the RequestedSecurityToken field, and parses it as an XML security token to get
 * its expiry in UTC. Subclasses may override GetSecurityTokenAsync to change the token string
 * before it is cached.
 */
using System;
using System.IdentityModel.Tokens;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    /// <summary>
    ///     An implementation of the <see cref="IAuthenticationHeaderValueProvider" /> interface that uses IMS as token
    ///     provider.
    /// </summary>
    /// <seealso cref="IAuthenticationHeaderValueProvider" />
    public class ImsAuthenticationHeaderValueProvider : AuthenticationHeaderValueProviderBase, IAuthenticationHeaderValueProvider
    {
        /// <summary>
        /// Static, so every instance shares one default handler collection, which is used only by
        /// DeserializeSamlToken.
        /// </summary>
        private static readonly SecurityTokenHandlerCollection s_securityTokenHandlerCollection =
            SecurityTokenHandlerCollection.CreateDefaultSecurityTokenHandlerCollection();

        private readonly Uri m_appliesToUri;
        private readonly Uri m_imsUri;
        private readonly string m_password;
        /// <summary>
        /// An initial count of 1 makes this an async mutex that serializes token fetches for this
        /// instance.
        /// </summary>
        private readonly SemaphoreSlim m_semaphore = new SemaphoreSlim(1);

        private readonly string m_username;
        /// <summary>
        /// Null until the first successful fetch; each refresh replaces the whole wrapper rather
        /// than mutating it.
        /// </summary>
        private CachedAuthenticationHeader m_cachedAuthenticationHeader;

        /// <summary>
        ///     Initializes a new instance of the <see cref="ImsAuthenticationHeaderValueProvider" /> class.
        /// </summary>
        /// <param name="imsUri">The IMS uri.</param>
        /// <param name="username">The username.</param>
        /// <param name="password">The password.</param>
        /// <param name="appliesToUri">The applies to uri.</param>
        public ImsAuthenticationHeaderValueProvider(Uri imsUri, string username, string password, Uri appliesToUri)
        {
            m_imsUri = imsUri;
            m_username = username;
            m_password = password;
            m_appliesToUri = appliesToUri;
        }

        /// <summary>
        ///     Asynchronously retrieves the authentication header value.
        /// </summary>
        /// <returns>
        ///     A <see cref="Task{TResult}" /> whose result will be the retrieved <see cref="AuthenticationHeaderValue" />.
        /// </returns>
        public override async Task<AuthenticationHeaderValue> GetAuthenticationHeaderValueAsync()
        {
            // Lock-free fast path: the wrapper yields null once expired, so null here means either
            // nothing cached yet or an expired token.
            AuthenticationHeaderValue result = m_cachedAuthenticationHeader?.AuthenticationHeaderValue;

            if (result == null)
            {
                await m_semaphore.WaitAsync().ConfigureAwait(false);

                try
                {
                    // Checked again after acquiring the semaphore because another caller may have
                    // refreshed the cache while this one waited.
                    result = m_cachedAuthenticationHeader?.AuthenticationHeaderValue;

                    if (result == null)
                    {
                        GetSecurityTokenOut getSecurityToken = await GetSecurityTokenAsync().ConfigureAwait(false);

                        var authenticationHeaderValue = new AuthenticationHeaderValue("Token", getSecurityToken.TokenString);

                        // ValidTo is already in UTC, matching the DateTime.UtcNow comparison
                        // inside CachedAuthenticationHeader.
                        m_cachedAuthenticationHeader = new CachedAuthenticationHeader(authenticationHeaderValue, getSecurityToken.ValidTo);

                        result = m_cachedAuthenticationHeader.AuthenticationHeaderValue;
                    }
                }
                finally
                {
                    // Released in finally so a failed fetch leaves the cache unchanged and does
                    // not block later callers, which will then attempt the fetch themselves.
                    m_semaphore.Release();
                }
            }

            return result;
        }

        /// <summary>
        ///     Asynchronously gets the security token.
        /// </summary>
        /// <returns>
        ///     A <see cref="Task" /> whose result will be the <see cref="GetSecurityTokenOut" />.
        /// </returns>
        protected virtual async Task<GetSecurityTokenOut> GetSecurityTokenAsync()
        {
            // Resolved as a relative URI: a base ending in "ims/" keeps that segment and appends
            // the path, while a base ending in "ims" without a trailing slash has that last
            // segment replaced.
            Uri requestUri = new Uri(m_imsUri, "rest/ActiveSTSService/json/IssueEx");

            string postContent = JsonConvert.SerializeObject(new JObject { { "AppliesTo", m_appliesToUri.AbsoluteUri },
                                                                           { "RequestType", "http://schemas.microsoft.com/idfx/requesttype/issue" },
                                                                           { "KeyType", "http://schemas.microsoft.com/idfx/keytype/symmetric" }
                                                                         });

            // Credentials are sent as Basic auth, the UTF-8 bytes of "username:password" in
            // base64, and a JSON response is requested.
            var requestMessage = new HttpRequestMessage(HttpMethod.Post, requestUri)
                                 {
                                     Headers =
                                     {
                                         Authorization =
                                             new AuthenticationHeaderValue("Basic",
                                                                           Convert.ToBase64String(
                                                                               Encoding.UTF8.GetBytes($"{m_username}:{m_password}"))),
                                         Accept =
                                         {
                                             new MediaTypeWithQualityHeaderValue("application/json")
                                         }
                                     },
                                     Content = new StringContent(postContent, null, "application/json")
                                 };

            requestMessage.Headers.UserAgent.TryParseAdd($"Put your application name there/1.0.0.0 (Windows NT 6.2; WOW64)");

            // The body is parsed whatever the status code; a non-JSON body makes JObject.Parse
            // throw, and a missing RequestedSecurityToken key makes the indexer return null so
            // ToString throws.
            HttpResponseMessage response = await new HttpClient().SendAsync(requestMessage).ConfigureAwait(false);

            var json = JObject.Parse(await response.Content.ReadAsStringAsync().ConfigureAwait(false));

            string tokenString = json["RequestedSecurityToken"].ToString();

            // The raw token string is kept for the header, while the parsed token supplies only
            // the expiry time.
            return new GetSecurityTokenOut { TokenString = tokenString, ValidTo = DeserializeSamlToken(tokenString).ValidTo.ToUniversalTime() };
        }

        /// <summary>
        /// Returns null when no handler in the default collection can read the XML at the reader's
        /// current position.
        /// </summary>
        private static SecurityToken DeserializeSamlToken(string tokenString)
        {
            SecurityToken securityToken = null;

            using (var stringReader = new StringReader(tokenString))
            using (var xr = XmlReader.Create(stringReader))
            {
                if (s_securityTokenHandlerCollection.CanReadToken(xr))
                {
                    securityToken = s_securityTokenHandlerCollection.ReadToken(xr);
                }
            }

            return securityToken;
        }

        /// <summary>
        /// Expiry is enforced lazily on read rather than by a timer, so an expired entry stays in
        /// the field until the next refresh replaces it.
        /// </summary>
        private class CachedAuthenticationHeader
        {
            private readonly AuthenticationHeaderValue m_authenticationHeaderValue;

            public CachedAuthenticationHeader(AuthenticationHeaderValue authenticationHeaderValue, DateTime validUntil)
            {
                m_authenticationHeaderValue = authenticationHeaderValue;
                ValidUntil = validUntil;
            }

            private DateTime ValidUntil { get; }

            /// <summary>
            /// The comparison is strict: with ValidUntil at 10:00:00 UTC, a read at exactly
            /// 10:00:00 still returns the header, and a read at 10:00:01 returns null and triggers
            /// a refresh.
            /// </summary>
            public AuthenticationHeaderValue AuthenticationHeaderValue => DateTime.UtcNow > ValidUntil
                ? null
                : m_authenticationHeaderValue;
        }

        /// <summary>
        ///     Defines result for <see cref="GetSecurityTokenAsync" />.
        /// </summary>
        protected struct GetSecurityTokenOut
        {
            /// <summary>
            ///     Gets or sets the value of token string.
            /// </summary>
            /// <value>
            ///     The value of token string.
            /// </value>
            public string TokenString { get; set; }

            /// <summary>
            ///     Gets or sets the token valid to date.
            /// </summary>
            /// <value>
            ///     The token valid to date.
            /// </value>
            public DateTime ValidTo { get; set; }
        }
    }
}
