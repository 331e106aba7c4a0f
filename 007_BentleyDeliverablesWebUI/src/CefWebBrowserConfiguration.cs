/*
 * Configures and starts the embedded Chromium runtime once per process: InitializeCef builds a
 * CefSettings object through CreateSettings and passes it to Cef.Initialize, and UninitializeCef
 * shuts the runtime down. CreateSettings takes the locale and Accept-Language list from the user's
 * UI culture and the installed UI culture. It places the cache under the local application data
 * area, reads an optional remote debugging port from the machine registry, and registers a custom
 * scheme served by the supplied factory. A second InitializeCef call in the same process does
 * nothing, so settings changed after the first call are never applied.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Gateway.Connection;
using Bentley.Deliverables.WebUI.Handlers;
using CefSharp;
using CefSharp.Wpf;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Win32;

namespace Bentley.Deliverables.WebUI
{
    public static class CefWebBrowserConfiguration
    {
        /// <summary>
        /// Last folder of the cache root built by BrowserCacheDir.
        /// </summary>
        private const string c_pathToCacheFolder = "PWDMConnectorCache";
        private const string c_cacheFolderName = "BrowserCache";
        /// <summary>
        /// Full registry path read by GetRemoteDebuggingPort; the value comes from the machine-wide
        /// hive, not the per-user one.
        /// </summary>
        private const string C_DELIVERABLES_KEY = "HKEY_LOCAL_MACHINE\\SOFTWARE\\Bentley\\ProjectWise Deliverables Management connector for ProjectWise";

        /// <summary>
        /// The Cef.IsInitialized guard turns repeated calls into no-ops, so a factory passed on a
        /// later call is ignored.
        /// </summary>
        internal static void InitializeCef(IDownloadedDocumentSchemeHandlerFactory customDocumentSchemeFactory)
        {
            if (Cef.IsInitialized == false)
            {
                // Enable ExecuteTaskOnCefThread method.
                CefSharpSettings.ConcurrentTaskExecution = true;

                // Finally init the Cef before Chrome tries to initialize.
                Cef.Initialize(CreateSettings(customDocumentSchemeFactory));
            }
        }

        internal static string BrowserCacheDir => System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)), "Local", "Bentley", c_pathToCacheFolder);

        private static CefSettings CreateSettings(IDownloadedDocumentSchemeHandlerFactory customDocumentSchemeFactory)
        {
            // The logger comes from the global service provider, so that provider must be built
            // before Cef is initialized.
            var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<CefSettings>>();
            using (logger.BeginScope("CefSettings CreateSettings"))
            {
                // Locale should be determined before other settings, because of syncing with Accept-Language header.
                string userLocale = GetSuggestedUserLocale();
                // Yes, we have to use Wpf version.
                var settings = new CefSettings()
                {
                    RootCachePath = BrowserCacheDir,
                    CachePath = System.IO.Path.Combine(BrowserCacheDir, c_cacheFolderName),
                    PersistSessionCookies = true,
                    //Sync locale and Accept-Language.
                    Locale = userLocale,
                    // Set language for all CEF networking requests. This setting should be syncronized with "Locale" setting above.
                    // See https://bitbucket.org/chromiumembedded/cef/issues/1596 for details.
                    AcceptLanguageList = string.Join(",", GenerateAcceptLanguageList()),
                };
                
                // The port comes only from the registry; when there is no valid value,
                // RemoteDebuggingPort keeps its default.
                int? remotePort = GetRemoteDebuggingPort();
                if (remotePort.HasValue)
                {
                    settings.RemoteDebuggingPort = remotePort.Value;
                }
                // Passes the same underscore-form locale as a Chromium command-line switch, so the
                // UI language matches Locale.
                settings.CefCommandLineArgs.Add("lang", userLocale);
                logger.LogInformation("Browser accepted languages set to '{AcceptLanguageList}', locale - locale",settings.AcceptLanguageList);

                // Fighting with artifacts.
                // See: https://stackoverflow.com/questions/58748138/cefsharp-weird-artifacts-when-scrolling?noredirect=1&lq=1
                settings.SetOffScreenRenderingBestPerformanceArgs();

                // Possibly it will have new name in the future Chromium versions: "enable-threaded-scrolling"
                settings.CefCommandLineArgs.Add("disable-threaded-scrolling", "1");

                // When SSL validation is disabled in WebConfiguration, the switch is set to 1 and
                // Chromium accepts invalid certificates for every page in this process.
                string ignoreSslErrors = WebConfiguration.IsSslValidationEnabled ? "0" : "1";
                settings.CefCommandLineArgs.Add("ignore-certificate-errors", ignoreSslErrors);

                // The scheme is marked secure, with CORS, fetch and CSP bypass, so pages can
                // request documents from it through fetch. Its name is taken from the factory, so
                // it must be set before this call.
                settings.RegisterScheme(new CefCustomScheme
                {
                    SchemeName = customDocumentSchemeFactory.SchemeName,
                    SchemeHandlerFactory = customDocumentSchemeFactory,
                    IsSecure = true,
                    IsCorsEnabled = true,
                    IsFetchEnabled = true,
                    IsCSPBypassing = true,
                });



                return settings;
            }
        }

        /// <summary>
        /// Returns null when the value is missing or is not an integer; for example, a stored value
        /// of 9222 parses to port 9222, which is then logged.
        /// </summary>
        private static int? GetRemoteDebuggingPort()
        {
            object val = Registry.GetValue(C_DELIVERABLES_KEY, "RemoteDebuggingPort", null);
            if (val != null && Int32.TryParse(val.ToString(), out int port))
            {
                var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<CefSettings>>();
                using (logger.BeginScope(nameof(GetRemoteDebuggingPort)))
                {
                    logger.LogInformation("Remote debugging enabled, listening on port {Port}", port);
                    return port;
                }
            }

            return null;
        }

        /// <summary>
        /// Walks each culture up its parent chain, first the user's UI culture and then the
        /// installed one, and then appends en-US and en; Distinct drops repeats. For a user culture
        /// of de-AT and an installed culture of en-US, the result is de-AT, de, en-US, en.
        /// </summary>
        internal static IEnumerable<string> GenerateAcceptLanguageList()
        {
            // Cef Sharp 47 forms Accept-Language header with a limit of 100 characters.
            // Remaining locales will be ignored.
            // See https://github.com/cefsharp/CefSharp/issues/3280#issuecomment-538969228 and                                    
            // https://bitbucket.org/chromiumembedded/cef/raw/66e6ab3ef80bf41823af4b3fc062ae3905219de0/libcef/common/net_service/cookie_service.cc

            var codes2Letters = new List<string>();

            var cultures = new[] { Common.Lang.UserLanguage.UICulture, CultureInfo.InstalledUICulture };
            foreach(var culture in cultures)
            {
                var c = culture;

                // The invariant culture is the root of every parent chain, so reaching it ends the
                // walk.
                while (c.LCID != CultureInfo.InvariantCulture.LCID)
                {
                    codes2Letters.Add(c.Name);
                    c = c.Parent;
                }
            }

            // Always add English
            codes2Letters.Add("en-US");
            codes2Letters.Add("en");

            return codes2Letters.Distinct();
        }

        /// <summary>
        /// For example, a UI culture name of fr-FR becomes fr_FR.
        /// </summary>
        private static string GetSuggestedUserLocale()
        {
            // en_us instead of en-us due to https://github.com/cefsharp/CefSharp/issues/3539#issuecomment-571224954
            return Common.Lang.UserLanguage.UICulture.Name.Replace('-', '_');
        }

        public static void UninitializeCef() => Cef.Shutdown();
    }
}
