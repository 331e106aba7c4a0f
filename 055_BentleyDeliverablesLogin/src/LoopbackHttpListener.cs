/*
 * Runs a small Kestrel web host on a localhost port to receive the OIDC redirect, with at most one
 * listener per port kept in a static dictionary and handed out by GetOrCreate. A GET query string
 * or a POST form body that arrives on the configured path is wrapped in a LoginResponseItem and
 * passed to whoever awaits WaitForNextRequestAsync, through a task source that is replaced after
 * each response. The request handler then waits for every completion source the consumer added to
 * that item, and redirects the browser to a portal landing page that reports success or failure.
 * WaitToRespond lets a caller wait for requests still being handled before Dispose removes the
 * port entry and stops the host.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Bentley.Deliverables.Common.DependencyInjection;
using IdentityModel.OidcClient;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Login
{
    /// <summary>
    /// This is an abstraction intended for communicating the login response to external objects outside of Bentley Identity Service.
    /// </summary>
    public class LoopbackHttpListener : IDisposable
    {
        /// <summary>
        /// Default wait for WaitForNextRequestAsync: 300 seconds, which is five minutes.
        /// </summary>
        private const int c_defaultTimeout = 300;   // seconds

        /// <summary>
        /// Maps a port to its listener; GetOrCreate reads and fills it under a lock, and Dispose
        /// removes the entry so a later GetOrCreate on that port builds a fresh host.
        /// </summary>
        private static IDictionary<int, LoopbackHttpListener> s_listenerPerPortDict = new Dictionary<int, LoopbackHttpListener>();

        /// <summary>
        /// http server that we'll use for this plugin (based on asp.net core a.k.a. Kestrel)
        /// </summary>
        private readonly IWebHost m_host;

        /// <summary>
        /// shared instance of ILogger
        /// </summary>
        private readonly ILogger m_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<LoopbackHttpListener>>();

        /// <summary>
        /// http server is supposed to be local, thus we'll store the url path statically, so that we may exclude all other requests
        /// </summary>
        private string m_urlPath;
        /// <summary>
        /// Kept so that Dispose can remove this listener's entry from the per-port dictionary.
        /// </summary>
        private int m_urlPort;
        /// <summary>
        /// Set on the first Dispose call so that later calls do nothing.
        /// </summary>
        private bool m_disposed;
        /// <summary>
        /// Supplies the portal base URL used to build the redirect sent back to the browser after
        /// login.
        /// </summary>
        private readonly IBuddiUrlProvider m_buddiProvider = ServiceProviderInstance.Instance.GetRequiredService<IBuddiUrlProvider>();

        /// <summary>
        /// this is where we keep before calling set() on the received task
        /// </summary>
        private TaskCompletionSource<LoginResponseItem> m_taskSource = new TaskCompletionSource<LoginResponseItem>();

        /// <summary>
        /// We don't want to shut down kestrel before sending the redirect to the browser - so we wait for pending requests and block reading our C# objects while processing...
        /// </summary>
        private ICollection<TaskCompletionSource<bool>> m_tasksResponsesInProgress = new List<TaskCompletionSource<bool>>();

        /// <summary>
        /// Private: instances come from GetOrCreate. If building or starting the host throws, the
        /// exception leaves GetOrCreate before the dictionary assignment, so nothing is stored for
        /// that port.
        /// </summary>
        private LoopbackHttpListener(int port, string path = null)
        {
            m_logger.LogTrace("LoopbackHttpListener({RedirectPort}, {RedirectPath})", port, path);

            // Normalizes the path so that it both starts and ends with "/": "oidc-signin/" becomes
            // "/oidc-signin/", and null becomes "/". Requests must match this path, trailing slash
            // included.
            if (path == null)
            {
                path = string.Empty;
            }
            if (!path.StartsWith("/", StringComparison.Ordinal))
            {
                path = "/" + path;
            }
            if (!path.EndsWith("/", StringComparison.Ordinal))
            {
                path += "/";
            }
            m_urlPath = path;
            m_urlPort = port;

            m_logger.LogDebug("Starting kestrel server for localhost:{port}", port);
            // Replaces the host's logging with the Bentley provider, binds Kestrel to localhost on
            // the given port only, and installs Configure as the request pipeline.
            m_host = new WebHostBuilder()
                .ConfigureLogging(builder => builder
                        .ClearProviders()
                        .AddProvider(new Common.Logging.BentleyLoggerProvider())
                )
                .UseKestrel(options =>
                {
                    // Gives Kestrel the application's shared service provider.
                    options.ApplicationServices = ServiceProviderInstance.Instance;
                    options.ListenLocalhost(port);
                })
                .Configure(Configure)
                .Build();
            // Once the host has started, requests are handled on Kestrel's threads alongside
            // whatever the caller does next.
            m_host.Start();
        }

        /// <summary>
        /// The lock makes lookup and creation one step, so two callers asking for the same port get
        /// the same host. If a listener already exists, the path argument is ignored:
        /// GetOrCreate(32560, "other") returns the first listener, which keeps its original path.
        /// </summary>
        public static LoopbackHttpListener GetOrCreate(int port, string path = null)
        {
            lock (s_listenerPerPortDict)
            {
                if (s_listenerPerPortDict.TryGetValue(port, out var listener))
                {
                    return listener;
                }
                else
                {
                    var listenerNew = new LoopbackHttpListener(port, path);
                    return s_listenerPerPortDict[port] = listenerNew;
                }
            }
        }

        /// <summary>
        /// Binds a TcpListener to loopback port 0 so the OS picks a free port, reads that port back
        /// and releases it. Another process can take the port before it is reused.
        /// </summary>
        private int GetRandomUnusedPort()
        {
            m_logger.LogTrace("{Method}()", nameof(GetRandomUnusedPort));

            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            m_logger.LogDebug("{Method}() result {Port}", nameof(GetRandomUnusedPort), port);

            return port;
        }

        /// <summary>
        /// This is where we add a specific middleware webhosting logic for handline the returning redirect call with the code in the response
        /// </summary>
        /// <param name="app"></param>
        private void Configure(IApplicationBuilder app)
        {
            // Terminal handler for every request. Each request registers a completion source for
            // as long as it runs, so WaitToRespond can wait for it. The finally block completes
            // and removes that source on every exit path, including 404, 405, 415 and exceptions.
            app.Run(async ctx => {
                var ts = new TaskCompletionSource<bool>();
                try
                {
                    m_tasksResponsesInProgress.Add(ts);

                    m_logger.LogDebug("Kestrel request received: {RequestMethod} {RequestPath}", ctx.Request.Method, ctx.Request.Path);
                    // Requests for any other path get 404 and never touch m_taskSource.
                    if (ctx.Request.Path != m_urlPath)
                    {
                        ctx.Response.StatusCode = (int)HttpStatusCode.NotFound;
                        return;
                    }
                    // For GET, the whole query string, leading "?" included, becomes the login
                    // response string.
                    if (ctx.Request.Method == HttpMethods.Get)
                    {
                        await SetResult(ctx.Request.QueryString.Value, ctx).ConfigureAwait(false);
                        return;
                    }
                    else if (ctx.Request.Method == HttpMethods.Post)
                    {
                        if (!ctx.Request.ContentType.Equals("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase))
                        {
                            ctx.Response.StatusCode = (int)HttpStatusCode.UnsupportedMediaType;
                            return;
                        }
                        // The form body is read to the end as UTF-8 and handed over as raw text,
                        // without parsing.
                        using (var sr = new System.IO.StreamReader(ctx.Request.Body, Encoding.UTF8))
                        {
                            var content = await sr.ReadToEndAsync().ConfigureAwait(false);
                            await SetResult(content, ctx).ConfigureAwait(false);
                            return;
                        }
                    }
                    // Methods other than GET and POST get 405.
                    ctx.Response.StatusCode = (int)HttpStatusCode.MethodNotAllowed;
                    return;
                }
                finally
                {
                    // The value false is never read; WaitToRespond only waits for completion.
                    ts.TrySetResult(false);
                    m_tasksResponsesInProgress.Remove(ts);
                }
            });
        }

        /// <summary>
        /// Appends "PwePlugin/AfterLoginLanding" to the path of the "BTSPortal.URL" entry and adds
        /// a success flag, plus an escaped error when one is given. With base path "/" and error
        /// "access denied", this gives
        /// "/PwePlugin/AfterLoginLanding?success=false&amp;error=access%20denied".
        /// </summary>
        private Uri GetPortalAfterLoginUrl(bool success, string errorMsg = null)
        {
            var portalBaseUrl = m_buddiProvider.GetBuddiUrlSync("BTSPortal.URL");
            var portalAfterLoginUri = new UriBuilder(portalBaseUrl) {
                Path = portalBaseUrl.AbsolutePath + "PwePlugin/AfterLoginLanding",
                Query = $"success={(success ? "true" : "false")}" + (errorMsg == null ? "" : $"&error=" + Uri.EscapeDataString(errorMsg))
            }.Uri;
            return portalAfterLoginUri;
        }

        private async Task SetResult(string value, HttpContext ctx)
        {
            m_logger.LogTrace("{Method}({Result})", nameof(SetResult), value);
            try
            {
                var loginResponseItem = new LoginResponseItem(value);
                // Completes the source the current waiter holds, then swaps in a fresh one for the
                // next request. A response that arrives while nobody is waiting is set on a source
                // that is then dropped, so a later WaitForNextRequestAsync waits for the following
                // request.
                m_taskSource?.TrySetResult(loginResponseItem);
                m_taskSource = new TaskCompletionSource<LoginResponseItem>();

                // Takes a snapshot of the callbacks added to the item up to this point, clears the
                // list and waits for all of them, so the browser gets no answer until each
                // consumer completes its source. With no callbacks, WhenAll yields an empty array,
                // no successful result is found, and the failure redirect is sent with a null
                // error.
                var processCallbackTasks = loginResponseItem.LoginResponseProcessedCallbacks.Select(ts => ts.Task).ToList();
                loginResponseItem.LoginResponseProcessedCallbacks.Clear();
                var loginResults = await Task.WhenAll(processCallbackTasks).ConfigureAwait(false);
                // Success needs at least one result that is not an error; on failure, the first
                // result's Error, which may be null, goes into the redirect.
                if (loginResults.FirstOrDefault(t => !t.IsError) == null)
                {
                    var failedLoginResult = loginResults.FirstOrDefault();
                    var onFailUri = GetPortalAfterLoginUrl(false, failedLoginResult?.Error).AbsoluteUri;
                    m_logger.LogWarning("Invalid loginResult, redirecting to failed login page. Url: {Url}", onFailUri);
                    // A 301 with a Location header sends the browser on to the portal landing
                    // page.
                    ctx.Response.StatusCode = (int)HttpStatusCode.MovedPermanently;
                    ctx.Response.Headers.Append("Location", onFailUri);
                    ctx.Response.Body.Flush();
                    return;
                }
                var onSuccessUri = GetPortalAfterLoginUrl(true).AbsoluteUri;
                m_logger.LogTrace("Redirecting to succeeded login page. Url: {Url}", onSuccessUri);
                ctx.Response.StatusCode = (int)HttpStatusCode.MovedPermanently;
                ctx.Response.Headers.Append("Location", onSuccessUri);
                ctx.Response.Body.Flush();
            }
            catch (Exception ex)
            {
                // Any exception, including a callback source that was faulted (WhenAll rethrows
                // it), turns into a 400 with a small HTML page.
                m_logger.LogWarning(ex, "Caught exception during {Method}()", nameof(SetResult));
                ctx.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                ctx.Response.ContentType = "text/html";
#pragma warning disable CA1031 // Do not catch general exception types
                await ctx.Response.WriteAsync("<h1>Invalid request.</h1>").ConfigureAwait(false);
                ctx.Response.Body.Flush();
            }
#pragma warning restore CA1031 // Do not catch general exception types
        }

        /// <summary>
        /// Use this to wait for the LoginResponseItem to become available.
        /// </summary>
        public async Task<LoginResponseItem> WaitForNextRequestAsync(int timeoutInSeconds = c_defaultTimeout)
        {
            // Races the current task source against a delay. The default of 300 seconds gives a
            // 300000 ms delay; if the delay finishes first, the method returns null instead of
            // throwing.
            m_logger.LogTrace("{Method}({TimeoutSeconds})", nameof(WaitForNextRequestAsync), timeoutInSeconds);
            var cts = new System.Threading.CancellationTokenSource();
            var timeout = Task.Run(async () =>
            {
                await Task.Delay(timeoutInSeconds * 1000).ConfigureAwait(false);
                m_logger.LogTrace("{Method}() Timeout was reached, cancelling the task", nameof(WaitForNextRequestAsync));
                cts.Cancel();
                return null as LoginResponseItem;
            }, cts.Token);
            var result = await Task.WhenAny(m_taskSource.Task, timeout).ConfigureAwait(false);
            cts.Cancel();
            // Awaiting the task that finished first yields either the received item or null on
            // timeout.
            return await result.ConfigureAwait(false);
        }

        /// <summary>
        /// Call this one right after having received a response
        /// to make sure we don't close the incoming httprequest
        /// prematurely without having sent the redirect to be loaded to the browser.
        /// </summary>
        public async Task WaitToRespond()
        {
            // Waits on a snapshot of the requests still in progress; if none are running, this
            // completes at once.
            await Task.WhenAll(m_tasksResponsesInProgress.Select(t => t.Task).ToList()).ConfigureAwait(false);
        }

        #region IDisposable Support
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Removes the port entry first, so a later GetOrCreate creates a new listener, then
        /// disposes the host, which stops Kestrel.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (m_disposed)
                return;
            m_disposed = true;

            if (disposing)
            {
                if (s_listenerPerPortDict.ContainsKey(m_urlPort))
                {
                    s_listenerPerPortDict.Remove(m_urlPort);
                }
                m_host.Dispose();
            }
        }
        #endregion
    }
}
