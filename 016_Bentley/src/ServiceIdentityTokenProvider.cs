/*
 * Obtains a security token from a WS-Trust security token service using a username and key. The
 * constructor stores the credentials and URLs, fixes the key type to symmetric and certificate
 * validation to chain trust, and makes the STS URL end in UserName. GetToken builds a
 * username-over-HTTPS WS-Trust channel, sends one Issue request scoped to the search API URL, and
 * closes the channel. GetTokenBase64 wraps that call and encodes the returned token XML as base64.
 */
using System;
using System.IdentityModel.Protocols;
using System.IdentityModel.Protocols.WSTrust;
using System.IdentityModel.Tokens;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Security;
using System.Text;
namespace Bentley
{
    /// <summary>
    /// Implements the IServiceIdentityTokenProvider.  This will use the ServiceIdentityName and ServiceIdentityKey, along with ServiceAddress to request the corresponding identity token from WITS.
    /// </summary>
    public class ServiceIdentityTokenProvider : IServiceIdentityTokenProvider
    {
        #region Private Fields
        private string m_serviceIdentityName;
        private string m_serviceIdentityKey;
        private string m_activeStsUrl;
        private string m_searchApiUrl;
        private string m_requestedKeyType;
        private X509CertificateValidationMode m_certificateValidationMode;
        #endregion
        #region Protected methods
        public virtual SecurityToken GetToken()
        {
            // Uses only values fixed by the constructor; every call makes a fresh request to the
            // STS, and nothing is cached.
            return GetToken(m_serviceIdentityName, m_serviceIdentityKey, m_activeStsUrl, m_searchApiUrl, m_certificateValidationMode, m_requestedKeyType);
        }
        /// <summary>
        /// Gets a token from the security token service
        /// </summary>
        protected virtual SecurityToken GetToken(string username, string password, string activeStsUrl, string imsSearchApiUrl, X509CertificateValidationMode certificateValidationMode, string requestedKeyType)
        {
            WS2007HttpBinding stsBinding = null;
            WSTrustChannelFactory trustChannelFactory = null;
            IWSTrustChannelContract channel = null;
            try
            {
                // Prepare WS-Trust channel for token issuance
                stsBinding = new WS2007HttpBinding();
                // With TransportWithMessageCredential, HTTPS secures the channel while the
                // username and password travel inside the SOAP message, which is why the message
                // credential type is UserName.
                stsBinding.Security.Mode = SecurityMode.TransportWithMessageCredential;
                stsBinding.Name = "wsTrustUserName";
                stsBinding.Security.Message.ClientCredentialType = MessageCredentialType.UserName;
                // Turning off service credential negotiation and security context establishment
                // keeps the exchange to a single request and reply, with no session set up first.
                stsBinding.Security.Message.NegotiateServiceCredential = false;
                stsBinding.Security.Message.EstablishSecurityContext = false;
                stsBinding.Security.Message.AlgorithmSuite = SecurityAlgorithmSuite.Default;
                stsBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Windows;
                stsBinding.Security.Transport.ProxyCredentialType = HttpProxyCredentialType.None;
                stsBinding.Security.Transport.Realm = "";
                // Two minutes each for open, close and send, and five minutes to wait for the
                // reply.
                stsBinding.OpenTimeout = new TimeSpan(0, 2, 0);
                stsBinding.CloseTimeout = new TimeSpan(0, 2, 0);
                stsBinding.SendTimeout = new TimeSpan(0, 2, 0);
                stsBinding.ReceiveTimeout = new TimeSpan(0, 5, 0);
                EndpointAddress ea = new EndpointAddress(activeStsUrl);
                trustChannelFactory = new WSTrustChannelFactory(stsBinding, ea);
                // For the parameterless GetToken this is ChainTrust, so the STS certificate must
                // chain to a trusted root.
                trustChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = certificateValidationMode;
                trustChannelFactory.Credentials.SupportInteractive = false;
                trustChannelFactory.Credentials.UserName.UserName = username;
                trustChannelFactory.Credentials.UserName.Password = password;
                // Issue Request Security Token (RST)
                RequestSecurityToken rst = new RequestSecurityToken();
                // The search API URL becomes AppliesTo, so the token is requested for that service
                // rather than for the STS itself.
                rst.AppliesTo = new EndpointReference(imsSearchApiUrl);
                rst.RequestType = "http://schemas.microsoft.com/idfx/requesttype/issue";
                rst.KeyType = requestedKeyType;
                channel = trustChannelFactory.CreateChannel();
                SecurityToken token = channel.Issue(rst);
                // Close the channel cleanly
                ((ICommunicationObject)channel).Close();
                channel = null;
                trustChannelFactory.Close();
                trustChannelFactory = null;
                return token;
            }
            finally
            {
                if (channel != null)
                {
                    ((ICommunicationObject)channel).Abort();
                }
                if (trustChannelFactory != null)
                {
                    trustChannelFactory.Abort();
                }
            }
        }

        #endregion
        #region Public Methods
        /// <summary>
        /// Constructor
        /// </summary>
        public ServiceIdentityTokenProvider(string serviceIdentityName, string serviceIdentityKey, string activeStsUrl, string searchApiUrl)
        {
            m_serviceIdentityName = serviceIdentityName;
            m_serviceIdentityKey = serviceIdentityKey;
            m_searchApiUrl = searchApiUrl;
            m_requestedKeyType = "http://schemas.microsoft.com/idfx/keytype/symmetric";
            m_certificateValidationMode = X509CertificateValidationMode.ChainTrust;
            // EndsWith is case-sensitive here, and a null activeStsUrl throws. For example, a URL
            // ending "/wst" becomes ".../wst/UserName", one ending "/wst/" gets just "UserName"
            // appended, and one already ending in "UserName" is kept as it is.
            if (activeStsUrl.EndsWith("UserName"))
            {
                m_activeStsUrl = activeStsUrl;
            }
            else
            {
                string userNameSuffix;
                if (activeStsUrl.EndsWith("/"))
                {
                    userNameSuffix = "UserName";
                }
                else
                {
                    userNameSuffix = "/UserName";
                }
                m_activeStsUrl = string.Format("{0}{1}", activeStsUrl, userNameSuffix);
            }
        }
        /// <summary>
        /// Gets the token and verifies it can be parsed. Returns null if the object is missing.
        /// </summary>
        public virtual string GetTokenBase64()
        {
            // Exceptions from GetToken are not caught here; null comes back only when the token is
            // not a GenericXmlSecurityToken.
            SecurityToken token = GetToken();
            GenericXmlSecurityToken genericXmlToken = token as GenericXmlSecurityToken;
            if (null == genericXmlToken)
                return null;

            // The token's outer XML is UTF-8 encoded before base64, so a caller decodes the base64
            // and then the UTF-8 to get the XML back.
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(genericXmlToken.TokenXml.OuterXml.ToString()));
        }
        
        #endregion
    }
}
