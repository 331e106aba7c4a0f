/*
 * Governs closing of the embedded browser through a three-state flag shared with other code. Unset
 * cancels the close and asks the page whether it has unsaved changes. If the page gives no answer
 * within a second, the flag becomes NoAnswer and a new close is started. That close comes back
 * here and shows a native Yes/No box. CanClose lets one close through and resets the flag.
 */
using Bentley.Deliverables.WebUI.Dialogs;
using Bentley.Deliverables.WebUI.JSHelpers;
using CefSharp;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

namespace Bentley.Deliverables.WebUI.Handlers
{
    internal class JsDialogHandler : IJsDialogHandler
    {
        private readonly EmbeddedBrowserWindow m_mainWindow;
        private readonly JavascriptSafeExecutor m_jsExecutor;
        /// <summary>
        /// Must match the object name tested in the script sent from OnBeforeUnloadDialog.
        /// </summary>
        public const string ExposedJSObjectName = "pwePluginIntegrationCallbacksToJS";
        /// <summary>
        /// Shared with other code. Whatever sets CanClose there makes the next unload request pass.
        /// </summary>
        private BrowserDialogState m_currentBrowserDialogState;

        public JsDialogHandler(EmbeddedBrowserWindow m_mainWindow, JavascriptSafeExecutor jsExecutor, BrowserDialogState browserDialogStateStorage)
        {
            this.m_mainWindow = m_mainWindow;
            m_jsExecutor = jsExecutor;
            m_currentBrowserDialogState = browserDialogStateStorage;
        }

        public bool OnBeforeUnloadDialog(IWebBrowser chromiumWebBrowser, IBrowser browser, string messageText, bool isReload, IJsDialogCallback callback)
        {
            switch (m_currentBrowserDialogState.canBrowserClose)
            {
                // The flag is a one-shot permission. It goes back to Unset so a later close or
                // reload is questioned again.
                case CanBrowserClose.CanClose:
                {
                    m_currentBrowserDialogState.canBrowserClose = CanBrowserClose.Unset;
                    callback.Continue(true); 
                }
                    break;

                case CanBrowserClose.Unset:
                {
                    // The unload is cancelled at once. The page is then asked asynchronously, so
                    // this CEF callback never waits on script.
                    callback.Continue(false);

                    // Discarded task. Any exception inside it goes unobserved.
                    _ = Task.Run(async () =>
                    {
                        // isReload is written as a JavaScript literal, for example true becomes
                        // "true". The script does nothing if the page lacks the callback object or
                        // function, which leaves Result null.
                        JavascriptResponse result = await m_jsExecutor.EvaluateJsAsync(
                                $@"
                        if (typeof pwePluginIntegrationCallbacksToJS === 'object' && typeof pwePluginIntegrationCallbacksToJS.saveChangesDialogResult === 'function') {{
                            pwePluginIntegrationCallbacksToJS.saveChangesDialogResult({isReload.ToString().ToLower()});
                        }}", TimeSpan.FromSeconds(1))
                            .ConfigureAwait(false);

                        // A null Result covers a timeout after one second, a missing callback
                        // function, or a function that returns nothing.
                        if (result.Result == null) //applies when the answer never came back from js
                        {
                            m_currentBrowserDialogState.canBrowserClose = CanBrowserClose.NoAnswer;
                            // CloseBrowser must run on the window's UI thread. The non-forced
                            // close runs unload handling again, so the flag set to NoAnswer just
                            // above routes it to the message box.
                            await m_mainWindow.Dispatcher.InvokeAsync(() =>
                            {
                                m_mainWindow.Browser.GetBrowser().CloseBrowser(false);
                            });
                        }
                    });
                }
                    break;

                case CanBrowserClose.NoAnswer:
                {
                    m_mainWindow.Dispatcher.InvokeAsync(() =>
                    {
                        // The default button is No, so pressing Enter keeps the window and its
                        // unsaved changes.
                        bool closeCefBrowser = MessageBox.Show(m_mainWindow, Properties.Resources.UnsavedChangesMessage, Properties.Resources.CloseWindowCaption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation,
                                MessageBoxResult.No) == MessageBoxResult.Yes;
                        if (closeCefBrowser)
                        {
                            callback.Continue(true);
                        }
                        else
                        {
                            callback.Continue(false);
                            // After a refusal the flag returns to Unset, so the next close asks
                            // the page first again.
                            m_currentBrowserDialogState.canBrowserClose = CanBrowserClose.Unset;
                        }
                    });
                }
                    break;
                default:
                    callback.Continue(false);
                    break;
            }

            // True tells CEF this handler owns the dialog; the outcome is delivered through
            // callback.Continue.
            return true;
        }

        public void OnDialogClosed(IWebBrowser chromiumWebBrowser, IBrowser browser) { }

        /// <summary>
        /// False leaves alert, confirm and prompt dialogs to CEF's default handling.
        /// </summary>
        public bool OnJSDialog(IWebBrowser chromiumWebBrowser, IBrowser browser, string originUrl, CefJsDialogType dialogType, string messageText, string defaultPromptText, IJsDialogCallback callback, ref bool suppressMessage)
        {
            return false;
        }

        public void OnResetDialogState(IWebBrowser chromiumWebBrowser, IBrowser browser) { }
    }
}
