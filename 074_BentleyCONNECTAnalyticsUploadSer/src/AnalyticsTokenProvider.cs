/*
 * Gets OAuth2 access tokens by posting a refresh-token grant to the oauth2/token endpoint on the
 * host of the requested service realm. The constructor takes a JSON token response and keeps only
 * its refresh_token. Each GetServiceSecurityToken call builds a form-encoded body through
 * FormGetServiceSecurityTokenRequestBody and sends it synchronously through WebRequestHelper,
 * which uses this class's MakeRequest. It then turns the JSON reply into an Authorization header
 * with ParseGetServiceSecurityTokenResponse. The refresh token is never replaced from a reply, so
 * every request reuses the one given at construction.
 */
using System;
using System.Net;
using System.Text;
using Bentley.CONNECT.Analytics.UploadClient;
using Newtonsoft.Json.Linq;
using System.Reflection;

namespace Bentley.CONNECT.Analytics.UploadService
{
    public class AnalyticsTokenProvider : WebRequestor, ISecurityTokenProvider
        {
        /// <summary>
        /// Sent as client_id in every refresh request body.
        /// </summary>
        const string ClientId = "YOUR-CLIENT-ID";

        /// <summary>
        /// Holds the refresh token string, not a URI.
        /// </summary>
        private readonly string m_refreshUri;

        /// <summary>
        /// Create a token provider from a JSON token response that holds a refresh token
        /// </summary>
        public AnalyticsTokenProvider(string token)
            {
            // JObject.Parse throws on malformed JSON. A missing refresh_token key makes the
            // indexer return null, so the ToString call then throws NullReferenceException.
            JObject resp = JObject.Parse(token);
            m_refreshUri = resp["refresh_token"].ToString();
            }

        /// <summary>
        /// Specialized override to change the content type.
        /// </summary>
        public override WebRequest MakeRequest(Uri uri, RequestMethod method)
            {
            var result = base.MakeRequest(uri, method);
            // The token endpoint is sent key=value form pairs, so whatever content type the base
            // class set is replaced.
            result.ContentType = "application/x-www-form-urlencoded";
            return result;
            }

        #region get token
        /// <summary>
        /// Forms an OIDC token request body that exchanges a refresh token for an access token.
        /// </summary>
        private string FormGetServiceSecurityTokenRequestBody(string refreshToken)
            {
            var builder = new StringBuilder();
            builder.AppendFormat("client_id={0}&", ClientId);
            builder.AppendFormat("refresh_token={0}&", refreshToken);
            builder.Append("grant_type=refresh_token");
            return builder.ToString();
            }

        /// <summary>
        /// Parses a response for a service security token and encodes it into an HTTP header value
        /// </summary>
        private ITokenHeader ParseGetServiceSecurityTokenResponse(string resp)
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).trace("got refreshed token");

            JObject credentials = JObject.Parse(resp);
            string token = credentials["access_token"].ToString();
            string type = credentials["token_type"].ToString();

            // For example, a token_type of Bearer and an access_token of abc give the header value
            // "Bearer abc".
            string headerValue = String.Format("{0} {1}", type, token);

            // Each parsed reply gets a fresh GUID as its id and an empty refresh token.
            return new TokenHeader(Guid.NewGuid().ToString(), "Authorization", headerValue, "");
            }

        /// <summary>
        /// Blocking request for service security token for OIDC
        /// </summary>
        public ITokenHeader GetServiceSecurityToken(string serviceRealm)
            {
            this.GetLogger(MethodInfo.GetCurrentMethod()).info("Requesting token from Analytics for service {0}", serviceRealm);

            Uri serviceRealmUri = new Uri(serviceRealm);
            Uri stsuri = new Uri(String.Format("{0}/{1}", serviceRealmUri.GetLeftPart(UriPartial.Authority).TrimEnd('/'), "oauth2/token"));
            return WebRequestHelper.IssueSyncRequest(this, stsuri, RequestMethod.Post,
                () => FormGetServiceSecurityTokenRequestBody(m_refreshUri),
                ParseGetServiceSecurityTokenResponse);
            }

        /// <summary>
        /// Does nothing, so a token reported as suspect is not evicted by this provider.
        /// </summary>
        public void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken)
            {
            // noop
            }
        #endregion

        /// <summary>
        /// Read-only header value handed back to callers; its setters are private.
        /// </summary>
        private class TokenHeader : ITokenHeader
            {

            public TokenHeader(string id, string headerName, string headerValue, string refreshToken)
                {
                this.Id = id;
                this.HeaderName = headerName;
                this.HeaderValue = headerValue;
                this.RefreshToken = refreshToken;
                }

            public string Id
                {
                get;
                private set;
                }

            public string HeaderName
                {
                get;
                private set;
                }

            public string HeaderValue
                {
                get;
                private set;
                }

            public string RefreshToken
                {
                get;
                private set;
                }
            }
        }
    }
