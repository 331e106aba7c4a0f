/*
 * Keeps the signed-in user's token state for the process behind a lazily built singleton, and
 * stores the refresh token in a registry cache. Every change goes through the SavedToken setter:
 * null to a value raises OnLogin, a value to null raises OnLogout, and a value to a value raises
 * OnRefresh. The singleton's handlers save or delete the registry refresh token in response. Login
 * happens either silently, by trading a stored refresh token for new tokens and user info under a
 * semaphore, or interactively, through a modal MainLoginWindow whose LoginResult becomes the new
 * SavedToken. IsLoggedIn first checks the current token's expiry and otherwise tries the silent
 * path.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Logging;
using Bentley.Deliverables.Common.WindowHandling;
using Bentley.Deliverables.Login.Dialogs;
using IdentityModel.OidcClient;
using IdentityModel.OidcClient.Results;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Login
{
    public class OidcLogin : IDisposable
    {

        public event EventHandler<LoginEventArgs> OnLogin;
        public event EventHandler OnLogout;
        public event EventHandler<RefreshEventArgs> OnRefresh;

        #region static instance related code
        /// <summary>
        /// Created on first access to Instance.
        /// </summary>
        private static OidcLogin s_instance;
        /// <summary>
        /// Written only through the SavedToken setter, so each change raises the matching event.
        /// </summary>
        private SavedToken m_savedToken;

        private readonly TokenRegistryCache m_registryCache;
        private readonly OidcClient m_oidcClient;

        /// <summary>
        /// This is our custom window class. It shall be kept in memory while it is visible.
        /// </summary>
        private MainLoginWindow m_loginWindow;

        // To detect redundant calls
        private bool m_disposedValue;

        private readonly ILogger m_logger;
        /// <summary>
        /// Lets only one TryLoginRefreshToken run at a time, so concurrent callers don't send the
        /// same single-use refresh token twice.
        /// </summary>
        private readonly SemaphoreSlim m_refreshTokenAsyncLock = new SemaphoreSlim(1, 1);

        public static OidcLogin Instance
        {
            get
            {
                // On first access, adds TLS 1.2 to the protocols already enabled, takes the
                // authority from the "IMSOpenID" entry, builds the client and attaches the
                // handlers that persist tokens.
                if (s_instance == null)
                {
                    ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;

                    var imsProvider = ServiceProviderInstance.Instance.GetRequiredService<IBuddiUrlProvider>();
                    var options = new OidcClientOptions
                    {
                        Authority = imsProvider.GetBuddiUrlSync("IMSOpenID").AbsoluteUri,
                        ClientId = OIDCLoginDetails.ClientId,
                        RedirectUri = OIDCLoginDetails.RedirectUri,
                        Scope = OIDCLoginDetails.Scope,
                        FilterClaims = false,
                        RefreshTokenInnerHttpHandler = new HttpClientHandler(),
                    };
                    // Sends the OidcClient library's own logging to the Bentley provider.
                    options.LoggerFactory.AddProvider(new BentleyLoggerProvider());

                    s_instance = new OidcLogin(new OidcClient(options), new TokenRegistryCache());
                    // Only the singleton gets these handlers; an OidcLogin built directly through
                    // the public constructor never writes to the registry on its own.
                    s_instance.OnLogin += (object o, LoginEventArgs t) =>
                    {
                        s_instance.m_logger.LogTrace("OnLogin saving refresh token");
                        s_instance.m_registryCache.SaveRefreshToken(t.SavedToken.RefreshToken);
                    };
                    s_instance.OnLogout += (object o, EventArgs t) =>
                    {
                        s_instance.m_logger.LogTrace("OnLogout deleting refresh token");
                        s_instance.m_registryCache.DeleteRefreshToken();
                    };
                    s_instance.OnRefresh += (object o, RefreshEventArgs t) =>
                    {
                        s_instance.m_logger.LogTrace("OnRefresh saving new refresh token");
                        s_instance.m_registryCache.SaveRefreshToken(t.SavedToken.RefreshToken);
                    };
                }
                return s_instance;
            }
        }
        /// <summary>
        /// Takes the client and cache from the caller; the logger comes from the shared service
        /// provider.
        /// </summary>
        public OidcLogin(OidcClient oidcClient, TokenRegistryCache registryCache)
        {
            m_registryCache = registryCache;
            m_oidcClient = oidcClient;
            m_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<OidcLogin>>();
        }
        #endregion


        internal OidcClient Client => m_oidcClient;

        public SavedToken SavedToken
        {
            get { return m_savedToken; }
            private set
            {
                m_logger.LogTrace("Set {SavedToken} {Value}", nameof(SavedToken), new SerializableWrapper(value));
                var oldValue = m_savedToken;
                m_savedToken = value;
                // Setting null while the token is already null raises no event.
                if (value == null && oldValue != null)
                {
                    m_logger.LogTrace("OnLogout event invoke()");
                    OnLogout?.Invoke(this, new EventArgs());
                }
                else if (value != null && oldValue == null)
                {
                    m_logger.LogTrace("OnLogin event invoke()");
                    OnLogin?.Invoke(this, new LoginEventArgs(value));
                }
                else if (value != null && oldValue != null)
                {
                    m_logger.LogTrace("OnRefresh event invoke()");
                    OnRefresh?.Invoke(this, new RefreshEventArgs(value));
                }
            }
        }

        /// <summary>
        /// Will call <see cref="TryLoginRefreshToken"/> if token is expired.
        /// </summary>
        public bool IsLoggedIn
        {
            get
            {
                // A token counts as valid while more than one minute of it remains: with expiry at
                // 10:00, this returns true until 09:59. Past that point, the refresh runs on the
                // thread pool and the calling thread blocks on Result until it finishes, which can
                // mean network calls.
                if (this.SavedToken != null && this.SavedToken.AccessTokenExpiration.AddMinutes(-1) > DateTime.Now)
                {
                    return true;
                }
                return Task.Run(() =>
                {
                    return TryLoginRefreshToken();
                }).Result;
            }
        }

        /// <summary>
        /// Call this method to refresh the access_token when using the oidc flow
        /// to log in. If this method succeeds YOU MUST SAVE THE NEW RESULT because
        /// the refresh_token is one-time use, and this call invalidates the supplied
        /// refresh_token. However, you can call the method again immediately after saving
        /// the result of a succesful call, and the most recent refresh_token is being
        /// used to get a new one (and so on).
        /// </summary>
        private async Task<bool> TryLoginWithRefreshToken(string refreshToken)
        {
            m_logger.LogTrace("{Method}()", nameof(TryLoginWithRefreshToken));

            var refreshTokenResponse = await m_oidcClient.RefreshTokenAsync(refreshToken).ConfigureAwait(false);
            m_logger.LogDebug("Refresh token result: {RefreshTokenResult}", new SerializableWrapper(refreshTokenResponse));

            // On failure, clearing SavedToken raises OnLogout if a token was set, and the
            // singleton then deletes the registry entry.
            if (refreshTokenResponse == null || refreshTokenResponse.IsError)
            {
                m_logger.LogWarning("Refreshing token using refreshToken has failed. Setting SavedToken to null");
                this.SavedToken = null;
                return false;
            }

            var userInfoResult = await m_oidcClient.GetUserInfoAsync(refreshTokenResponse.AccessToken).ConfigureAwait(false);
            m_logger.LogDebug("Fetch userInfo: {UserInfo}", new SerializableWrapper(userInfoResult));

            // The old refresh token has already been used up by the refresh above. Clearing
            // SavedToken first lets OnLogout delete the registry entry, and saving the new refresh
            // token afterwards keeps it. Doing these in the other order would let the handler
            // erase the new token.
            if (userInfoResult == null || userInfoResult.IsError)
            {
                m_logger.LogWarning("Fetching userInfo has failed. Setting SavedToken to null and keeping the new refreshToken in registry");
                this.SavedToken = null;
                m_registryCache.SaveRefreshToken(refreshTokenResponse.RefreshToken);
                return false;
            }

            // The assignment raises OnLogin when there was no token, or OnRefresh when one
            // existed; both handlers save the new refresh token.
            this.SavedToken = new SavedToken(refreshTokenResponse, userInfoResult);
            return true;
        }

        /// <summary>
        /// Call this method to refresh the access_token when using the oidc flow
        /// to log in. This method calls <see cref="TryLoginWithRefreshToken"/>.
        /// </summary>
        public async Task<bool> TryLoginRefreshToken()
        {
            m_logger.LogTrace("{Method}()", nameof(TryLoginRefreshToken));
            await m_refreshTokenAsyncLock.WaitAsync().ConfigureAwait(false);
            try
            {
                // With no token in memory, this falls back to the refresh token stored in the
                // registry.
                if (this.SavedToken == null)
                {
                    m_logger.LogTrace("Saved token is null, trying to find in registry");

                    var refreshTokenFromRegistry = m_registryCache.GetRefreshToken();
                    m_logger.LogDebug("refreshToken from registry found: {RefreshTokenFound}", refreshTokenFromRegistry != null);
                    if (refreshTokenFromRegistry == null)
                    {
                        return false;
                    }

                    var results = await TryLoginWithRefreshToken(refreshTokenFromRegistry).ConfigureAwait(false);
                    if (results)
                    {
                        return true;
                    }

                    m_logger.LogDebug("Logging in using refreshToken from registry has failed, deleting entry in registry");
                    // Deletes the registry entry only if it still holds the token that failed. The
                    // user-info failure path may have stored a newer refresh token, and that one
                    // is kept.
                    if (m_registryCache.GetRefreshToken() == refreshTokenFromRegistry)
                    {
                        m_registryCache.DeleteRefreshToken();
                    }
                    return false;
                }
                else
                {
                    m_logger.LogTrace("Trying to login using saved refresh token");
                    // If this fails, TryLoginWithRefreshToken has already set SavedToken to null,
                    // which raises OnLogout.
                    var results = await TryLoginWithRefreshToken(this.SavedToken.RefreshToken).ConfigureAwait(false);
                    if (results)
                    {
                        return true;
                    }
                    m_logger.LogWarning("login using saved refresh token failed");
                    return false;
                }
            }
            finally
            {
                m_refreshTokenAsyncLock.Release();
            }
        }

        /// <summary>
        /// Fire and forget: the result and any exception from TryLoginWindow are never observed.
        /// </summary>
        public void StartTryLoginWindow(IntPtr hWndParent)
        {
            Task.Run(() =>
            {
                return TryLoginWindow(hWndParent);
            }).ConfigureAwait(false);
        }

        public async Task<bool> TryLoginWindow(IntPtr? hWndParent = null)
        {
            m_logger.LogTrace("{Method}()", nameof(TryLoginWindow));
#pragma warning disable CA1031 // Do not catch general exception types
            bool success = false;
            // If a login window is already open, a second caller doesn't open another one. It
            // waits for the Closed event and reports whether that window's LoginResult succeeded.
            // It does not set SavedToken; the call that opened the window does that.
            var theWindow = m_loginWindow;
            if (theWindow != null && !theWindow.IsClosed)
            {
                m_logger.LogTrace("Reusing already existing login window");

                var afterClose = new TaskCompletionSource<bool>();
                theWindow.Closed += (object s, EventArgs e) =>
                {
                    var result = theWindow.ViewModel.LoginResult;
                    m_logger.LogTrace("Login window closed, setting result to: {LoginResult}", result);
                    afterClose.TrySetResult(result != null && !result.IsError);
                };
                m_logger.LogTrace("Activating the window and forcing to be 'Topmost'");
                // Activate has to run on the window's own dispatcher thread.
                await theWindow.Dispatcher.InvokeAsync(() =>
                {
                    theWindow.Activate();
                });

                return await afterClose.Task.ConfigureAwait(false);
            }
            else
            { 
                m_logger.LogTrace("Creating new login window");
                // ShowDialog blocks the window thread until the dialog closes. While it is open,
                // m_loginWindow points to it so that concurrent calls reuse it. The closure sets
                // success, which is read once the await returns.
                await CustomUIThreadHandler.InvokeWindowCreation(() =>
                {
                    try
                    {
                        var newWindow = new MainLoginWindow(hWndParent);
                        m_loginWindow = newWindow;
                        newWindow.ShowDialog();
                        m_logger.LogTrace("Login window ShowDialog() done");
                        m_loginWindow = null;
                        var result = newWindow.ViewModel.LoginResult;
                        m_logger.LogTrace("Login window after ShowDialog result: {LoginResult}", new SerializableWrapper(result));
                        if (result != null && !result.IsError)
                        {
                            // Raises OnLogin, or OnRefresh if a token already existed. If the
                            // SavedToken constructor throws because a claim is missing, the token
                            // stays unchanged.
                            this.SavedToken = new SavedToken(result);
                            success = true;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions from creating or showing the window, or from building the
                        // token, are logged and leave success false.
                        m_logger.LogError(ex, "ShowLoginWindow error");
                    }
                }).ConfigureAwait(false);
                m_logger.LogTrace("{Method}() result: {Success}", nameof(TryLoginWindow), success);
                return success;
            }
#pragma warning restore CA1031 // Do not catch general exception types
        }

        public void Logout()
        {
            m_logger.LogTrace("{Method}()", nameof(Logout));

            // Raises OnLogout only if a token was set; the singleton then deletes the registry
            // refresh token.
            this.SavedToken = null;
        }

        #region IDisposable Support
        /// <summary>
        /// Disposes the semaphore and any login window still open; later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                if (disposing)
                {
                    m_refreshTokenAsyncLock.Dispose();
                    m_loginWindow?.Dispose();
                }
                m_disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
