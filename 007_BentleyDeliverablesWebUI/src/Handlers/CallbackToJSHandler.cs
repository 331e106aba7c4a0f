/*
 * Connects the host's OIDC login state and page queries to a JavaScript object,
 * pwePluginIntegrationCallbacksToJS, that the page may define. The constructor subscribes to login
 * and logout so each event calls into that object through the shared JavascriptSafeExecutor.
 * GetCurrentPageIdentifier works the other way: it evaluates script in the page and returns a
 * Guid, or null on any failure instead of throwing.
 */
using System;
using System.Threading.Tasks;
using Bentley.Deliverables.Login;
using Microsoft.Extensions.Logging;
using Bentley.Deliverables.WebUI.JSHelpers;
using CefSharp;

namespace Bentley.Deliverables.WebUI.Handlers
{
    class CallbackToJSHandler
    {
        public const string ExposedJSObjectName = "pwePluginIntegrationCallbacksToJS";

        public CallbackToJSHandler(ILogger logger, IWebBrowser browser, OidcLogin oidcLogin, JavascriptSafeExecutor jsExecutor)
        {
            m_logger = logger;
            m_webBrowser = browser;
            m_jsExecutor = jsExecutor;

            // From here on, each login or logout raised by oidcLogin reaches the page for as long
            // as oidcLogin holds this handler.
            oidcLogin.OnLogin += OnOidcLogin;
            oidcLogin.OnLogout += OnOidcLogout;
        }

        private void LogMethodStart(string logText)
        {
            m_logger.LogTrace(logText);
        }

        public async Task<Guid?> GetCurrentPageIdentifier()
        {
            LogMethodStart("CallbackToJSHandler.GetCurrentPageIdentifier");

            // The script checks that the object and function exist first, so a page without them
            // produces no value instead of a script error.
            var jsResultTask = m_jsExecutor.EvaluateJsAsync(@"
                if (typeof pwePluginIntegrationCallbacksToJS === 'object' && typeof pwePluginIntegrationCallbacksToJS.getCurrentPageIdentifier === 'function') {
                    pwePluginIntegrationCallbacksToJS.getCurrentPageIdentifier();
                }", TimeSpan.FromSeconds(1));
            // Awaiting WhenAny on the single task waits for it to finish without rethrowing, so
            // the canceled and faulted states can be checked below before Result is read.
            await Task.WhenAny(jsResultTask).ConfigureAwait(false);

            if (jsResultTask.IsCanceled)
            {
                m_logger.LogInformation($"When calling pwePluginIntegrationCallbacksToJS.getCurrentPageIdentifier(), Task was canceled");
                return null;
            }

            if (jsResultTask.IsFaulted)
            {
                m_logger.LogError($"Error occured when calling {ExposedJSObjectName}.getCurrentPageIdentifier(), Task has failed. {jsResultTask.Exception}");
                return null;
            }

            var result = jsResultTask.Result;

            if (!result.Success)
            {
                m_logger.LogError($"Error occured when calling pwePluginIntegrationCallbacksToJS.getCurrentPageIdentifier(), JavascriptResponse is not success.");
                m_logger.LogError(result.Message);
                return null;
            }

            if (result.Result == null)
            {
                m_logger.LogDebug($"pwePluginIntegrationCallbacksToJS.getCurrentPageIdentifier(), returned a null value");
                return null;
            }

            Guid tmpResult;
            // A non-string result becomes null through the as cast and fails to parse, so a page
            // returning 42 logs "got 42" and yields null.
            if (Guid.TryParse(result.Result as string, out tmpResult))
            {
                return tmpResult;
            }

            m_logger.LogWarning($"Not Guid returned by {ExposedJSObjectName}.getCurrentPageIdentifier(), got {result.Result}");
            return null;
        }

        public void OnOidcLogout(Object sender, EventArgs e)
        {
            LogMethodStart("CallbackToJSHandler.OnOidcLogout");
            // Only the function name is passed, with no arguments; the event data is not forwarded
            // to the page.
            m_jsExecutor.ExecuteJsAsync("pwePluginIntegrationCallbacksToJS.onOidcLogout");
        }

        public void OnOidcLogin(Object sender, LoginEventArgs e)
        {
            LogMethodStart("CallbackToJSHandler.OnOidcLogin");
            m_jsExecutor.ExecuteJsAsync("pwePluginIntegrationCallbacksToJS.onOidcLogin");
        }

        private readonly IWebBrowser m_webBrowser;

        private readonly ILogger m_logger;
        private readonly JavascriptSafeExecutor m_jsExecutor;
    }
}
