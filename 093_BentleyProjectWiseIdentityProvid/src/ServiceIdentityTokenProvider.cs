using System;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Json;
using System.Text;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Gets service identity token from active STS.
    /// </summary>
    public class ServiceIdentityTokenProvider : IServiceIdentityTokenProvider
    {
        private readonly string m_serviceIdentityName;
        private readonly string m_serviceIdentityKey;
        private readonly string m_activeStsUrl;
        private readonly string m_searchApiUrl;

        /// <summary>
        /// Initializes a new instance of the <see cref="ServiceIdentityTokenProvider"/> class.
        /// </summary>
        /// <param name="serviceIdentityName">Name of the service identity.</param>
        /// <param name="serviceIdentityKey">The service identity key.</param>
        /// <param name="activeStsUrl">The active STS URL.</param>
        /// <param name="searchApiUrl">The search API URL.</param>
        public ServiceIdentityTokenProvider(string serviceIdentityName, string serviceIdentityKey, string activeStsUrl, string searchApiUrl)
        {
            m_serviceIdentityName = serviceIdentityName;
            m_serviceIdentityKey = serviceIdentityKey;
            m_searchApiUrl = searchApiUrl;

            if (activeStsUrl.EndsWith("/json/IssueEx"))
            {
                m_activeStsUrl = activeStsUrl;
            }
            else
            {
                m_activeStsUrl = string.Format("{0}{1}", activeStsUrl, activeStsUrl.EndsWith("/") ? "json/IssueEx" : "/json/IssueEx");
            }
        }

        /// <summary>
        /// Gets the token from active STS.
        /// </summary>
        /// <param name="username">Username in format userName@ims/imsoid.</param>
        /// <param name="password">Password of identity provider client.</param>
        /// <param name="activeStsUrl">Url of active STS used to issue token.</param>
        /// <param name="imsSearchApiUrl">IMS search API base url.</param>
        /// <returns>Token for access to IMS search API.</returns>
        protected virtual string GetToken(string username, string password, string activeStsUrl, string imsSearchApiUrl)
        {
            try
            {
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(activeStsUrl);
                httpWebRequest.Method = "POST";

                var credentialBytes = Encoding.UTF8.GetBytes(string.Format("{0}:{1}", username, password));
                var credential = Convert.ToBase64String(credentialBytes);
                httpWebRequest.Headers[HttpRequestHeader.Authorization] = string.Format("Basic {0}", credential);

                httpWebRequest.ContentType = "application/json";
                string jsonRequestBody = "{\"AppliesTo\":\"" + imsSearchApiUrl + "\"}";
                using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
                {
                    streamWriter.Write(jsonRequestBody);
                }

                using (HttpWebResponse webResponse = (HttpWebResponse)httpWebRequest.GetResponse())
                {
                    DataContractJsonSerializer ser = new DataContractJsonSerializer(typeof(TokenResponse));
                    TokenResponse obj = ser.ReadObject(webResponse.GetResponseStream()) as TokenResponse;
                    return obj.RequestedSecurityToken;
                }
            }
            catch (Exception ex)
            {
                Log.Debug("pwise.security.sts", this, string.Format("Could not get token. Ex: {0}.", ex));
                return null;
            }
        }

        /// <summary>
        /// Gets the token.
        /// </summary>
        /// <returns>Token from active STS.</returns>
        public virtual string GetToken()
        {
            return GetToken(m_serviceIdentityName, m_serviceIdentityKey, m_activeStsUrl, m_searchApiUrl);
        }

        /// <summary>
        /// Gets the token in base64 string format.
        /// </summary>
        /// <returns>Base 64 format token from active STS.</returns>
        public virtual string GetTokenBase64()
        {
            string token = GetToken();
            if (string.IsNullOrEmpty(token))
                return null;
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(token), Base64FormattingOptions.None);
        }
    }
}
