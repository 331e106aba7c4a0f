using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.WindowHandling;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Other;
using Bentley.Deliverables.WebUI.Downloads;

namespace Bentley.Deliverables.WebUI.Dialogs
{
    /// <summary>
    /// Factory to create dialogs with package browser.
    /// </summary>
    public static class EmbeddedBrowserWindowFactory
    {
        private static readonly List<EmbeddedBrowserWindow> s_existingWindowList = new List<EmbeddedBrowserWindow>();
        private static ILogger s_logger;
        private static readonly DocumentDownloadPathStorage s_documentDownloadPathStorage = new DocumentDownloadPathStorage();

        static EmbeddedBrowserWindowFactory()
        {
            s_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<EmbeddedBrowserWindow>>();
        }

        /// <summary>
        /// Creates package dialog.
        /// </summary>
        /// <param name="navigationActionData">Navigation action to perform in the browser.</param>
        /// <param name="pwProjectId">Project ID to open the browser for.</param>
        /// <param name="hWndParent">Handler of parent window (if present).</param>
        /// <param name="sessionManager">Session manager to use.</param>
        /// <param name="hidden">If true, the window is created hidden.</param>
        public static void CreatePackageDlg(
            IActionData navigationActionData,
            int pwProjectId,
            System.IntPtr hWndParent,
            ISessionManager sessionManager,
            bool hidden
            )
        {
            Common.WindowHandling.CustomUIThreadHandler.InvokeWindowCreation(
                () => CreatePackageDlgImpl(navigationActionData, pwProjectId, hWndParent, sessionManager, hidden)
            ).ConfigureAwait(false).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Creates warning dialog if enabled.
        /// </summary>
        /// <param name="hWndParent">Parent window.</param>
        /// <param name="key">Key to store existing warning message time stamps, typically loginUser+projectId.</param>
        /// <param name="periodInSeconds">Period between warning instances.</param>
        /// <param name="messageUrl">Warning message, string MUCH longer than this string is hard to parse, limit to 3-4 lines of text per URL encoding.</param>
        public static void CreateWarningDlg(
            System.IntPtr hWndParent,
            string key,
            uint periodInSeconds,
            string messageUrl
        )
        {
            CreateWarningDlgImpl(hWndParent, key, periodInSeconds, messageUrl);
        }

        public static EmbeddedBrowserWindow CreatePackageDlgImpl(
            IActionData navigationActionData,
            int pwProjectId,
            System.IntPtr hWndParent,
            ISessionManager sessionManager,
            bool hidden)
        {
            // clean up
            s_existingWindowList.RemoveAll(w => w.IsClosed);

            EmbeddedBrowserWindow packageDlgWindow = null;

            if (!(navigationActionData is IDraftPackageActionData draftPackageActionData &&
                  draftPackageActionData.TemplateType != TemplateTypeDraft.None))
            {
                // don't reuse windows for creating a request
                packageDlgWindow = s_existingWindowList.FirstOrDefault(
                    w =>
                    {
                        var windowGuid = w.GetIdentifier();
                        var packageGuid = (navigationActionData as IPackageActionData)?.PackageId;
                        return packageGuid == windowGuid && windowGuid != System.Guid.Empty;
                    });
            }

            if (packageDlgWindow != null)
            {
                s_logger.LogTrace("EmbeddedBrowserWindowFactory.CreatePackageDlgImpl found existing window to reuse");
                return packageDlgWindow.Reuse();
            }
            s_logger.LogTrace("EmbeddedBrowserWindowFactory.CreatePackageDlgImpl opening a new window");

            if (navigationActionData is IPackageActionData packageActionData)
            {
                sessionManager.Activate();
                // BC key is used to identify repository. This will be validated in Portal after loading URL
                packageActionData.RepositoryId = Gateway.TransmittalLibrary.GetPortalProjectBcKey(pwProjectId);
            }

            packageDlgWindow = new EmbeddedBrowserWindow(OidcLogin.Instance,
                    pwProjectId, navigationActionData, sessionManager, s_documentDownloadPathStorage);
            packageDlgWindow.ShowWindow(
                hWndParent,
                w => s_existingWindowList.Remove(w),
                hiddenWindow: hidden);

            s_existingWindowList.Add(packageDlgWindow);

            return packageDlgWindow;
        }

        public static EmbeddedBrowserWindow CreateWarningDlgImpl(
            System.IntPtr hWndParent,
            string key,
            uint periodInSeconds,
            string messageUrl
        )
        {
            if (periodInSeconds == 0 || string.IsNullOrEmpty(messageUrl))
            {
                return null;
            }

            var lastShowTime = RegistryHelper.ReadLastWarningDisplayedPeriod(key);

            if ((lastShowTime != null) && (lastShowTime.Value.TotalSeconds < periodInSeconds))
            {
                // do not show warning yet
                return null;
            }

            RegistryHelper.WriteLastWarningDisplayedTime(key);

            s_logger.LogTrace("EmbeddedBrowserWindowFactory.CreateWarningDlgImpl opening a new window");

            var window = new EmbeddedBrowserWindow(messageUrl, s_documentDownloadPathStorage);
            window.ShowModalWindow(hWndParent);

            return window;
        }
    }
}
