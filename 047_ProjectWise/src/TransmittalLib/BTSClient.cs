/*
 * Connects to the Bentley CONNECT client and supplies the service URL, the signed-in user's email
 * and the authorization token that other code uses. The Connection constructor looks up the portal
 * and service URLs. It then registers GetTokenString as the WSGSharp token delegate and subscribes
 * itself to the client's login and logout callbacks. Tokens are cached until five minutes before
 * the SAML token expires. A login refreshes the URLs and the token, then raises OnLogin. A logout
 * clears the token and URLs, then raises OnLogout.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization.Json;
using System.ServiceModel.Channels;
using System.Web.Script.Serialization;

using BTSTypes;
using BTS.Err;
using ProjectWise;
using TransmittalLib.RefHealing;
using System.IdentityModel.Tokens;
using ProjectWise.Managed.API;
using Bentley.Connect.Client.API;
using Bentley.Connect.Client.API.V1;
using System.Security.Cryptography.X509Certificates;
using System.Net.Sockets;
using BRIRIBEX.Audit;
using BTSWrk = BTS.Work;
using BRIRIBEX.Audit.Client;
using BRIRIBEX.Audit.Entities;
using BRIRIBEX.Audit.Context.WrksHistCtx;
using BTS.Notify;
using BRIRIBEX.Audit.CtxUtils;
using Newtonsoft.Json.Serialization;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using Console = System.Diagnostics.Debug;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using System.Resources;

namespace TransmittalLib
{
    /// <summary>
    /// Exception type with only a message constructor and a message-plus-inner-exception
    /// constructor, marked serializable.
    /// </summary>
    [Serializable]
    public class ExceptionForDisplay : Exception
    {
        public ExceptionForDisplay(string message, Exception innerException) : base(message, innerException) { }
        public ExceptionForDisplay(string message) : base(message) { }
    }
    
    
    /// <summary>
    /// Receives UserLoggedInEvent and UserLoggedOutEvent from the client because the constructor
    /// registers this instance as an event listener.
    /// </summary>
    internal class Connection : Bentley.Connect.Client.API.V1.Interface.IConnectClientEvents, IUrlProvider
    {
        private const bool USE_LOCAL_SERVER = false;

        private const string LOCAL_URL_SERVER = null;
        private const string LOCAL_URL_PORTAL = null;

        /// <summary>
        /// Created once per instance and disposed when the current AppDomain unloads.
        /// </summary>
        private readonly ConnectClientAPI ConnectClient;
        /// <summary>
        /// Holds the value returned by DeserializeToken, already prefixed with "Token ", or null
        /// after logout.
        /// </summary>
        private string TokenString;
        /// <summary>
        /// UTC time five minutes before the cached token's own expiry; GetTokenString treats the
        /// token as stale from then on.
        /// </summary>
        private DateTime TokenExpirationDate;
        public string PortalUri { get; private set; }

        /// <summary>
        /// CacheUrs runs before the token delegate is installed, because DeserializeToken needs
        /// m_btsUrl; the constructor throws if either URL cannot be resolved.
        /// </summary>
        public Connection()
        {
            ConnectClient = new ConnectClientAPI();
            AppDomain.CurrentDomain.DomainUnload += (o, i) => ConnectClient.Dispose();

            CacheUrs();

            WSGSharp.Token.TokenDelegate = GetTokenString;

            // This is a static setting on the storage library, so it applies to every storage
            // account in the AppDomain, not just this connection.
            Microsoft.WindowsAzure.Storage.CloudStorageAccount.UseV1MD5 = false;

            // Registered last, so the login and logout callbacks arrive only after the URLs are
            // cached.
            ConnectClient.AddClientEventListener(this);
        }

        /// <summary>
        /// The portal URL is checked first, so if it is missing the method throws before the
        /// service URL is read, and m_btsUrl keeps its previous value.
        /// </summary>
        private void CacheUrs()
        {
            PortalUri = ConnectClient.GetBuddiUrl("BTSPortal.URL");
            if (PortalUri == null)
            {
                throw new Exception(Resources.Connection_CacheUrs_Failed_to_get_portal_url);
            }
            m_btsUrl = ConnectClient.GetBuddiUrl("BTSSvc.URL");
            if (m_btsUrl == null)
            {
                throw new Exception(Resources.Connection_CacheUrs_Failed_to_get_server_url);
            }
        }


        /// <summary>
        /// Set by CacheUrs and reset to null by UserLoggedOutEvent.
        /// </summary>
        public string m_btsUrl { get; private set; }

        public string BtsUrl
        {
            get
            {
                var url = m_btsUrl;

                return url;
            }
        }

        /// <summary>
        /// Reuses the cached token while it exists and the adjusted expiry is still ahead. For
        /// example, a token valid until 10:00 UTC is reused until 9:55 UTC, and the next call after
        /// that fetches a new one.
        /// </summary>
        private string GetTokenString()
        {
            if (TokenString != null && TokenExpirationDate > DateTime.UtcNow)
                return TokenString;

            TokenString = DeserializeToken();
            return TokenString;
        }

        /// <summary>
        /// Returned in lower case. Client error code 10002 is rewrapped with the not-logged-in
        /// resource message; any other client error is rethrown unchanged.
        /// </summary>
        public string LoggedInUserEmail
        {
            get 
            {
                try
                {
                    return ConnectClient.GetUserInformation().UserEmail.ToLower();
                }
                catch (ConnectClientAPIException e)
                {
                    if (e.Code == 10002)
                        throw new Exception(Resources.Connection_Client_Not_LoggedIn, e);
                    throw;
                }
            }
        }
        public bool IsLoggedIn
        {
            get { return ConnectClient.IsLoggedIn(); }
        }

        /// <summary>
        /// Fetches the serialized token for m_btsUrl, base64-decodes it to UTF-8 SAML text and
        /// parses that only to read ValidTo. It returns the original base64 string with a "Token "
        /// prefix. It sets TokenExpirationDate but not TokenString, so callers must store the
        /// result.
        /// </summary>
        private string DeserializeToken()
        {
            string tokenString;
            try
            {
                tokenString = ConnectClient.GetSerializedDelegateSecurityToken(m_btsUrl);
            }
            catch (ConnectClientAPIException e)
            {
                if (e.Code == 10002)
                    throw new Exception(Resources.Connection_Client_Not_LoggedIn, e);
                throw;
            }
            var token = WSGSharp.Token.DeserializeSamlToken(Encoding.UTF8.GetString(Convert.FromBase64String(tokenString)));

            TokenExpirationDate = token.ValidTo.ToUniversalTime() - TimeSpan.FromMinutes(5);

            return "Token " + tokenString;
        }

        /// <summary>
        /// The URLs are re-resolved because logout clears them. The token is refreshed next, and
        /// handlers run last. Volatile.Read takes one snapshot of the delegate, so the null check
        /// and the call see the same value.
        /// </summary>
        public void UserLoggedInEvent()
        {
            CacheUrs();

            TokenString = DeserializeToken();
            var handler = System.Threading.Volatile.Read(ref ss);
            if (handler != null)
                handler();
        }

        /// <summary>
        /// Clearing TokenString forces the next GetTokenString call to fetch again, whatever
        /// TokenExpirationDate still holds.
        /// </summary>
        public void UserLoggedOutEvent()
        {
            TokenString = null;

            m_btsUrl = null;
            PortalUri = null;
            var handler = System.Threading.Volatile.Read(ref st);
            if (handler != null)
                handler();
        }

        internal delegate void Login();
        internal delegate void Logout();

        /// <summary>
        /// Adds or removes handlers without a lock. The loop retries the combine or remove whenever
        /// another thread replaced ss between the read and the compare-exchange.
        /// </summary>
        public event Login OnLogin
        {
            add
            {
                Login prev = ss;
                Login curr;

                do
                {
                    curr = prev;
                    var next = (Login)System.Delegate.Combine(curr, value);
                    prev = System.Threading.Interlocked.CompareExchange(ref ss, next, curr);
                } while (prev != curr);
            }
            remove
            {
                Login prev = ss;
                Login curr;

                do
                {
                    curr = prev;
                    var next = (Login)System.Delegate.Remove(curr, value);
                    prev = System.Threading.Interlocked.CompareExchange(ref ss, next, curr);
                } while (prev != curr);
            }
        }
        /// <summary>
        /// Uses the same compare-exchange retry loop as OnLogin, applied to st.
        /// </summary>
        public event Logout OnLogout
        {
            add
            {
                Logout prev = st;
                Logout curr;

                do
                {
                    curr = prev;
                    var next = (Logout)System.Delegate.Combine(curr, value);
                    prev = System.Threading.Interlocked.CompareExchange(ref st, next, curr);
                } while (prev != curr);
            }
            remove
            {
                Logout prev = st;
                Logout curr;

                do
                {
                    curr = prev;
                    var next = (Logout)System.Delegate.Remove(curr, value);
                    prev = System.Threading.Interlocked.CompareExchange(ref st, next, curr);
                } while (prev != curr);
            }
        }

        /// <summary>
        /// ss backs OnLogin and st backs OnLogout; both are null when there are no subscribers.
        /// </summary>
        private Login ss;
        private Logout st;
    }
}
