
/*
 * Obtains a service token from a token service. It posts a JSON request naming the service realm
 * with HTTP Basic credentials, then turns the returned SAML token into an Authorization header.
 * The request goes through WebRequestHelper, either synchronously or with callbacks, and
 * MakeRequest adds the credentials to each request it creates. The reply's RequestedSecurityToken
 * is read by the default token handlers, written back to XML and Base64-encoded into a Bearer
 * value. The XML is also kept on the returned header. Suspected tokens need no action here.
 */
namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.IO;
    using System.Net;
    using System.Reflection;
    using System.Text;
    using System.Xml;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Security token provider that requests service tokens from a token service using basic credentials.
    /// </summary>
    public class BentleyImsTokenProvider : WebRequestor, ISecurityTokenProvider
    {
        /// <summary>
        /// The token service address and the Basic credentials are fixed at construction.
        /// </summary>
        private readonly Uri m_stsUri;
        private readonly string m_userName;
        private readonly string m_password;

        /// <summary>
        /// Constructor.
        /// </summary>
        public BentleyImsTokenProvider(Uri stsUri, string userName, string password)
        {
            m_userName = userName;
            m_password = password;
            m_stsUri = stsUri;
        }

        /// <summary>
        /// Creates a web request carrying the basic credentials.
        /// </summary>
        public override WebRequest MakeRequest(Uri uri, RequestMethod method)
        {
            WebRequest request = base.MakeRequest(uri, method);
            // User name and password are joined with a colon and Base64-encoded from UTF-8. For
            // user a and password b the header value is Basic YTpi.
            string credentials = string.Format("{0}:{1}", m_userName, m_password);
            credentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials), Base64FormattingOptions.None);
            request.Headers.Add("Authorization", "Basic " + credentials);
            request.ContentType = "application/json";
            return request;
        }

        private string FormGetServiceSecurityTokenRequestBody(string serviceRealm)
        {
            // The property names become the JSON keys, and AppliesTo names the realm the token is
            // requested for.
            var body = new
            {
                AppliesTo = serviceRealm,
                RequestType = "http://schemas.microsoft.com/idfx/requesttype/issue",
                KeyType = "http://schemas.microsoft.com/idfx/keytype/symmetric"
            };
            return JsonConvert.SerializeObject(body);
        }

        private ITokenHeader ParseGetServiceSecurityTokenResponse(string response)
        {
            JObject json = JObject.Parse(response);
            // The JObject indexer returns null for a missing key, so a reply without
            // RequestedSecurityToken throws NullReferenceException here.
            string tokenString = json["RequestedSecurityToken"].ToString();
            // If no default handler can read the XML, DeserializeSamlToken returns null,
            // SerializeTokenToXml then returns null, and GetBytes throws on that null.
            System.IdentityModel.Tokens.SecurityToken token = DeserializeSamlToken(tokenString);
            string tokenXml = SerializeTokenToXml(token);
            string encodedToken = Convert.ToBase64String(Encoding.UTF8.GetBytes(tokenXml), Base64FormattingOptions.None);
            string headerValue = string.Format("Bearer {0}", encodedToken);
            // A fresh GUID id lets CachingTokenProvider recognise this exact token when it is
            // reported as suspect. The raw token XML is carried in RefreshToken.
            return new TokenHeader(Guid.NewGuid().ToString(), "Authorization", headerValue, tokenXml);
        }

        /// <summary>
        /// Serializes a security token to its XML form.
        /// </summary>
        public static string SerializeTokenToXml(System.IdentityModel.Tokens.SecurityToken token)
        {
            LoggingExtensions.GetLogger<ServiceChannel>(null, MethodBase.GetCurrentMethod()).trace("Serializing token");
            if (token == null)
            {
                return null;
            }

            // A GenericXmlSecurityToken already holds its XML, so that XML is returned as is, with
            // no handler involved.
            System.IdentityModel.Tokens.GenericXmlSecurityToken xmlToken = token as System.IdentityModel.Tokens.GenericXmlSecurityToken;
            if (xmlToken != null)
            {
                return xmlToken.TokenXml.OuterXml;
            }

            StringBuilder builder = new StringBuilder();
            // No XML declaration is written, so the output starts directly with the token element.
            using (XmlWriter writer = XmlWriter.Create(new StringWriter(builder), new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                System.IdentityModel.Tokens.SecurityTokenHandlerCollection handlers =
                    System.IdentityModel.Tokens.SecurityTokenHandlerCollection.CreateDefaultSecurityTokenHandlerCollection();
                // Indexing the collection by token picks the handler registered for that token's
                // type.
                System.IdentityModel.Tokens.SecurityTokenHandler handler = handlers[token];
                handler.WriteToken(writer, token);
                writer.Flush();
            }

            return builder.ToString();
        }

        /// <summary>
        /// Asynchronously requests a security token for the given service realm.
        /// </summary>
        public void AsyncGetServiceSecurityToken(string serviceRealm, Action<ITokenHeader> onDone, Action<Exception> onFailed, out Action cancelAction)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).info("Requesting token from STS for service {0}", serviceRealm);
            // The body is built through a delegate, and the reply string is parsed into a header
            // before onDone receives it.
            WebRequestHelper.IssueAsyncRequest(this, m_stsUri, RequestMethod.Post,
                () => FormGetServiceSecurityTokenRequestBody(serviceRealm),
                onFailed,
                strResp => onDone(ParseGetServiceSecurityTokenResponse(strResp)),
                out cancelAction);
        }

        /// <summary>
        /// Synchronously requests a security token for the given service realm.
        /// </summary>
        public ITokenHeader GetServiceSecurityToken(string serviceRealm)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).info("Requesting token from STS for service {0}", serviceRealm);
            // Synchronous counterpart that sends the same body and parses the reply with the same
            // method.
            return WebRequestHelper.IssueSyncRequest<ITokenHeader>(this, m_stsUri, RequestMethod.Post,
                () => FormGetServiceSecurityTokenRequestBody(serviceRealm),
                ParseGetServiceSecurityTokenResponse);
        }

        private System.IdentityModel.Tokens.SecurityToken DeserializeSamlToken(string tokenString)
        {
            System.IdentityModel.Tokens.SecurityToken token = null;
            System.IdentityModel.Tokens.SecurityTokenHandlerCollection handlers =
                System.IdentityModel.Tokens.SecurityTokenHandlerCollection.CreateDefaultSecurityTokenHandlerCollection();
            using (XmlReader reader = XmlReader.Create(new StringReader(tokenString)))
            {
                // If no default handler recognises the reader's content, null is returned instead
                // of an exception being thrown.
                if (handlers.CanReadToken(reader))
                {
                    token = handlers.ReadToken(reader);
                }
            }

            return token;
        }

        /// <summary>
        /// Does nothing for this provider.
        /// </summary>
        public void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken)
        {
        }

        /// <summary>
        /// Immutable header pairing the Authorization name with the Bearer value. RefreshToken
        /// holds the token XML.
        /// </summary>
        private class TokenHeader : ITokenHeader
        {
            public TokenHeader(string id, string headerName, string headerValue, string refreshToken)
            {
                Id = id;
                HeaderName = headerName;
                HeaderValue = headerValue;
                RefreshToken = refreshToken;
            }

            public string Id { get; private set; }

            public string HeaderName { get; private set; }

            public string HeaderValue { get; private set; }

            public string RefreshToken { get; private set; }
        }
    }
}
