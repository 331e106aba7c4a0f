/*
 * Synchronous wrappers around identity-provider HTTP calls: OIDC user info, an IMS user search,
 * token introspection, and discovery documents kept in a shared one-hour cache. Each fetcher takes
 * its inputs in the constructor, and its Fetch runs the async call through Task.Run and blocks on
 * Wait, so a failure surfaces as an AggregateException. OidcClientInt splits login into
 * PrepareLogin and ProcessResponse, and the AuthorizeState from the first is passed into the
 * second. Global's static constructor creates the shared BUDDI client, the cached IMS search URL
 * source and the discovery list that OIDCDicovery.Get locks on.
 */
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Microsoft.IdentityModel.Tokens;
using System;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Collections.Generic;
using System.Security.Claims;
using System.Net;
using System.IO;
using IdentityModel.Client;
using System.Threading;
using System.Threading.Tasks;
using System.Net.Http;

namespace Bentley
{    
    #region get oidc userInfo
    /// <summary>
    /// Class for fetching oidc user info
    /// </summary>
    internal class OIDCUserInfo
    {
        private string m_accessToken;
        private string m_endpoint;
        public OIDCUserInfo(string accessToken, string endpoint)
        {
            m_accessToken = accessToken;
            m_endpoint = endpoint;
        }
        /// <summary>
        /// Task.Run keeps FetchAsync's continuations off the caller's synchronization context,
        /// which is blocked in Wait; without it a context-bound caller could deadlock.
        /// </summary>
        public UserInfoResponse Fetch()
        {
            var task = Task.Run(() => FetchAsync());
            task.Wait();
            return task.Result;
        }
        private async System.Threading.Tasks.Task<UserInfoResponse> FetchAsync()
        {
            // A fresh HttpClient is built for each call, with a timeout of 60 seconds.
            var client = new HttpClient();
            client.Timeout = new TimeSpan(0, 0, 60);
            var request = new UserInfoRequest
            {
                Address = m_endpoint,
                Token = m_accessToken
            };
            return await client.GetUserInfoAsync(request);
        }
    }        
    #endregion

    #region get IMS userInfo
    /// <summary>
    /// Class for fetching IMS user info
    /// </summary>
    internal class IMSUserInfo
    {
        private string m_accessToken;
        private string m_userId;
        private string m_endpoint;
        public IMSUserInfo(string accessToken, string userId, string endpoint)
        {
            m_accessToken = accessToken;
            m_userId = userId;
            m_endpoint = endpoint;
        }
        /// <summary>
        /// Returns the raw response body, which is JSON text because the query asks for wt=json.
        /// </summary>
        public string Fetch()
        {
            var task = Task.Run(() => FetchAsync());
            task.Wait();
            return task.Result;
        }
        private async System.Threading.Tasks.Task<string> FetchAsync()
        {
            var client = new System.Net.Http.HttpClient();
            client.Timeout = new TimeSpan(0, 0, 60);

            // Backslashes are doubled before quotes are escaped, so the added backslashes are not
            // doubled again: a"b\c becomes a\"b\\c, while the reverse order would give a\\"b\\c
            // and end the quoted value early. A null id becomes the empty string.
            string userId = (m_userId ?? string.Empty).Replace("\\", "\\\\").Replace("\"", "\\\"");
            // The escaped id is then percent-encoded (for example jo e becomes jo%20e) and wrapped
            // in literal quotes; the endpoint is prefixed as it is, with no separator check.
            string url = m_endpoint + string.Format("/User/select?q=UserId:\"{0}\"&wt=json", Uri.EscapeDataString(userId));

            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, url);
            request.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", m_accessToken);
            var response = await client.SendAsync(request);
            // The body is returned whatever the status code, so an error response also comes back
            // as text.
            return response.Content.ReadAsStringAsync().Result;
        }
    }
    #endregion

    
    #region token Introspect
    /// <summary>
    /// Class for fetching oidc token introspection
    /// </summary>
    internal class OIDCIntrospect
    {
        private string m_accessToken;
        private string m_endpoint;
        private string m_clientId;
        private string m_clientSecret;
        public OIDCIntrospect(string accessToken, string endpoint, string clientId, string clientSecret)
        {
            m_accessToken = accessToken;
            m_endpoint = endpoint;
            m_clientId = clientId;
            m_clientSecret = clientSecret;
        }
        public TokenIntrospectionResponse Fetch()
        {
            var task = Task.Run(() => FetchAsync());
            task.Wait();
            return task.Result;
        }
        /// <summary>
        /// The client credentials go in the request body along with the token being introspected.
        /// </summary>
        private async System.Threading.Tasks.Task<TokenIntrospectionResponse> FetchAsync()
        {
            var client = new HttpClient();
            client.Timeout = new TimeSpan(0, 0, 60);
            var request = new TokenIntrospectionRequest
            {
                Token = m_accessToken,
                ClientId = m_clientId,
                ClientSecret = m_clientSecret
            };
            // The request has no Address of its own, so the client's BaseAddress decides where the
            // introspection request is sent.
            client.BaseAddress = new Uri(m_endpoint);
            return await client.IntrospectTokenAsync(request);
        }
    }
    #endregion
    #region Discovery with caching   
    /// <summary>
    /// Class discovery from idp
    /// </summary>
    /// 
    internal partial class OIDCDicovery
    {
        private string m_authority;
        private bool m_alterantiveIssuer;
        private List<string> m_alternativeEndpoints;
        /// <summary>
        /// Set together by Fetch; Get treats an entry as expired once the current time passes
        /// m_responseTime plus CacheTimeSec.
        /// </summary>
        DiscoveryDocumentResponse m_response;
        DateTime m_responseTime;
        private static int CacheTimeSec = 3600; // 3600 sec is one hour
        /// <summary>
        /// Returns a cached document when one matches the authority, the issuer flag and the
        /// endpoint list; otherwise it fetches and caches a new one.
        /// </summary>
        public static DiscoveryDocumentResponse Get(string authority, bool alterantiveIssuer, List<string> alterantiveEndpoints)
        {
            // Global.Discoveries is both the cache and its lock object, so every reader and writer
            // must lock it.
            Monitor.Enter(Global.Discoveries);
            try
            {
                // Walks backwards so that RemoveAt never shifts entries that have not been checked
                // yet.
                for (int i = Global.Discoveries.Count - 1; i >= 0; i--)
                {
                    OIDCDicovery cached = Global.Discoveries[i];
                    if (cached != null)
                    {
                        DateTime validThrough = cached.m_responseTime + new TimeSpan(0, 0, CacheTimeSec);
                        // Expiry is checked before matching, so stale entries for any authority
                        // are pruned on every lookup: an entry fetched at 10:00 is removed on the
                        // first lookup after 11:00.
                        if (DateTime.Now > validThrough)
                        {
                            Global.Discoveries.RemoveAt(i);
                            continue;
                        }

                        // string.Equals does an ordinal, case-sensitive comparison of the
                        // authority strings.
                        if (!string.Equals(cached.m_authority, authority))
                        {
                            continue;
                        }
                        if (cached.m_alterantiveIssuer != alterantiveIssuer)
                        {
                            continue;
                        }
                        if (!Module1.AreEndpointsEqual(cached.m_alternativeEndpoints, alterantiveEndpoints))
                        {
                            continue;
                        }
                        // Because the walk runs from the end, the most recently added matching
                        // entry wins.
                        return cached.m_response;
                    }

                    // Only null entries reach this line, and they are removed.
                    Global.Discoveries.RemoveAt(i);
                }
            }
            finally
            {
                Monitor.Exit(Global.Discoveries);
            }
            // The lock is released before the network fetch, so two callers that miss at the same
            // time both fetch and both add an entry.
            OIDCDicovery discovery = new OIDCDicovery(authority, alterantiveIssuer, alterantiveEndpoints);
            DiscoveryDocumentResponse response = discovery.Fetch();
            // A null response is not cached, so the next call fetches again; an exception from
            // Fetch propagates out and also leaves the cache unchanged.
            if (response != null)
            {
                Monitor.Enter(Global.Discoveries);
                try
                {
                    Global.Discoveries.Add(discovery);
                }
                finally
                {
                    Monitor.Exit(Global.Discoveries);
                }
            }
            return response;
        }

        public OIDCDicovery(string authority, bool alterantiveIssuer, List<string> alterantiveEndpoints)
        {
            m_authority = authority;
            m_alterantiveIssuer = alterantiveIssuer;
            m_alternativeEndpoints = alterantiveEndpoints;
        }
        /// <summary>
        /// The signature fits the token validator's issuer-validation callback. Both values are
        /// parsed as absolute URIs, so a relative or null value throws; the comparison is ordinal
        /// on the escaped absolute URI, so a host differing only in case matches, while a trailing
        /// slash difference such as /a versus /a/ does not.
        /// </summary>
        public static string IssuerValidatorUri(string issuer, SecurityToken securityToken, TokenValidationParameters validationParameters)
        {
            Uri tokenIssuerUri = new Uri(issuer);
            Uri sentIssuerUri = new Uri(validationParameters.ValidIssuer);
            if (Uri.Compare(tokenIssuerUri, sentIssuerUri, UriComponents.AbsoluteUri, UriFormat.UriEscaped, StringComparison.Ordinal) != 0)
            {
                throw new Exception(string.Format("The issuer of the token '{0}' does not match allowed '{1}'", issuer, validationParameters.ValidIssuer));
            }
            return issuer;
        }
        /// <summary>
        /// The timestamp is taken after the fetch completes, so the cache lifetime counts from the
        /// response and not from the request.
        /// </summary>
        public DiscoveryDocumentResponse Fetch()
        {
            var task = Task.Run(() => FetchAsync());
            task.Wait();
            m_response = task.Result;
            m_responseTime = DateTime.Now;
            return m_response;
        }
    }
    #endregion
    #region oidc Client++
    /// <summary>
    /// Oidc client extended class with methods for separation of command handler two-step procedure
    /// </summary>
    internal class OidcClientInt : IdentityModel.OidcClient.OidcClient
    {
        private string m_description;
        
        private IdentityModel.OidcClient.AuthorizeState m_state;
        private string m_responseData;
        IdentityModel.OidcClient.LoginResult m_result;

        public OidcClientInt(IdentityModel.OidcClient.OidcClientOptions options) : base(options)
        {
        }

        /// <summary>
        /// The returned state is also kept in m_state, but ProcessResponse replaces it with the
        /// state it receives.
        /// </summary>
        public IdentityModel.OidcClient.AuthorizeState PrepareLogin()
        {
            var task = System.Threading.Tasks.Task.Run(() => PrepareLoginIntAsync());
            task.Wait();
            IdentityModel.OidcClient.AuthorizeState result = task.Result;
            m_state = result;
            return result;
        }
        /// <summary>
        /// Copies a null-terminated native character buffer into a managed string. Because the
        /// state is passed in, preparing and processing can happen on different instances as long
        /// as the caller carries the state across.
        /// </summary>
        public unsafe IdentityModel.OidcClient.LoginResult ProcessResponse(char* response, IdentityModel.OidcClient.AuthorizeState state)
        {
            m_responseData = new string(response);
            m_state = state;
            // m_responseData and m_state must be set before the task starts, because
            // ProcessResponseIntAsync reads them from the fields; concurrent calls on one instance
            // would overwrite each other's values.
            var task = System.Threading.Tasks.Task.Run(() => ProcessResponseIntAsync());
            task.Wait();
            IdentityModel.OidcClient.LoginResult result = task.Result;
            m_result = result;
            return result;
        }
        public string Description { get => m_description; set => m_description = value; }
        private System.Threading.Tasks.Task<IdentityModel.OidcClient.AuthorizeState> PrepareLoginIntAsync()
        {
            CancellationToken cancellationToken = CancellationToken.None;
            // Null means no extra front-channel parameters are added to the authorize request.
            return PrepareLoginAsync(null, cancellationToken);
        }         

        private System.Threading.Tasks.Task<IdentityModel.OidcClient.LoginResult> ProcessResponseIntAsync()
        {
            CancellationToken cancellationToken = CancellationToken.None;
            return ProcessResponseAsync(m_responseData, m_state, null, cancellationToken);
        }
    }
    #endregion
    #region Get IMS Search Path
    /// <summary>
    /// Get IMS Url to query for user information is content of static file next to the buddi file at the same location
    /// this function gets the url for given authority and cache it in remory before next fetch        
    /// </summary>
    internal class CachedStringSource
    {
        private CachedStringSource.CacheEntry m_current;

        public string Get()
        {
            // The field is read once into a local, so the checks below and the returned value all
            // use the same entry.
            CachedStringSource.CacheEntry entry = this.m_current;
            if (entry == null)
            {
                string str = this.Fetch();
                // A failed first fetch caches nothing, so every call retries until a value
                // arrives.
                if (str == null)
                    return null;
                entry = new CachedStringSource.CacheEntry(str, 3600);
                this.m_current = entry;
            }
            else if (DateTime.Now > entry.expires)
            {
                // When a refresh returns null, the stale value is served and the expired entry
                // stays in place: an entry that expired at 12:00 keeps returning its old value at
                // 12:05, and every call tries to fetch again.
                string str = this.Fetch();
                if (str == null)
                    return entry.value;
                entry = new CachedStringSource.CacheEntry(str, 3600);
                this.m_current = entry;
            }
            return entry.value;
        }

        /// <summary>
        /// The base source has nothing to fetch, so a plain CachedStringSource always returns null.
        /// </summary>
        protected virtual string Fetch()
        {
            return null;
        }

        public CachedStringSource()
        {
            this.m_current = null;
        }

        private class CacheEntry
        {
            public DateTime expires;
            public string value;

            public CacheEntry(string newValue, int expSpan)
            {
                // Lifetime is counted from construction in seconds; the callers pass 3600, which
                // is one hour.
                this.expires = DateTime.Now + new TimeSpan(0, 0, expSpan);
                this.value = newValue;
            }
        }
    }
    internal class IMSSearchUrl : CachedStringSource
    {
        public IMSSearchUrl()
        {
        }

        protected override string Fetch()
        {
            // Asks the shared BUDDI client for the URL registered under this key for the region
            // code that Module1 supplies.
            return Global.BuddiClient.GetUrl("IMS.SearchService.URL", Module1.GetBuddiRegionCode());
        }
    }
    #endregion
    #region Global vars
    /// <summary>
    /// Global variable with buddi client declaration and itialization
    /// Also for caching idp discovery and the path to IMS user info 
    /// </summary>
    internal class Global
    {
        public static Bentley.Discovery.Buddi.Client.BUDDIClient BuddiClient = null; // global BUDDI client used in all place to reduce time consomption because of inicialization every time new BUDDI client
        public static IMSSearchUrl ImsSearchUrl = null; // path to IMS        
        public static System.Collections.Generic.List<OIDCDicovery> Discoveries = null; // caching discoveries
        /// <summary>
        /// Runs once, before any static member of Global is first used; the null field initializers
        /// run first and are then replaced here, so the three fields are set before any caller can
        /// read them.
        /// </summary>
        static Global()
        {
            BuddiClient = new Bentley.Discovery.Buddi.Client.BUDDIClient();
            ImsSearchUrl = new IMSSearchUrl();
            Discoveries = new System.Collections.Generic.List<OIDCDicovery>();
        }
    }
    #endregion

}
