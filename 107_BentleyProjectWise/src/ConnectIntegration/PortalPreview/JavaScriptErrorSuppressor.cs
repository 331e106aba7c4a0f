using System;
using Bentley.ProjectWise.ConnectIntegration.Utils;
using Bentley.ProjectWise.Utils;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview
{
    /// <summary>
    /// This class provides a few approaches to suppress the JavaScript error: Micorosoft JScript runtime error: 'console' is undefined.
    /// </summary>
    internal static class JavaScriptErrorSuppressor
    {
        private enum Mode
        {
            NoSuppression,
            WindowErrorSuppression,
            DialogBoxSuppression
        } // enum Mode

        private static Nullable<Mode> s_suppressionMode;

        /// <summary>
        /// Sets the ScriptErrorsSuppressed property to true to suppress all dialogs for scripting errors for the specified browser.
        /// </summary>
        /// <param name="webBrowser">WebBrowser whose script errors need to be suppressed.</param>
        public static void EnableDialogBoxSuppression(WebBrowser webBrowser)
        {
            if (Mode.DialogBoxSuppression != SupressionMode)
            {
                LogUtils.LogDebug(LogUtils.GetMyNameSpace(typeof(JavaScriptErrorSuppressor)), "DialogBox suppression mode is disabled.");
                return;
            }

            if (null == webBrowser)
            {
                LogUtils.LogError(LogUtils.GetMyNameSpace(typeof(JavaScriptErrorSuppressor)), "Failed to set the ScriptErrorsSuppressed property. The specified browser is invalid.");
                return;
            }

            webBrowser.ScriptErrorsSuppressed = true;
        }

        /// <summary>
        /// Installs a script error handler that always suppresses JavaScript errors that occur in the specified document.
        /// </summary>
        /// <param name="document">HtmlDocument whose window.onerror property need to be set and script errors need to be suppressed.</param>
        public static void EnableWindowErrorSuppression(HtmlDocument document)
        {
            if (Mode.WindowErrorSuppression != SupressionMode)
            {
                LogUtils.LogDebug(LogUtils.GetMyNameSpace(typeof(JavaScriptErrorSuppressor)), "window.onerror suppression mode is disabled.");
                return;
            }

            if (null == document)
            {
                LogUtils.LogError(LogUtils.GetMyNameSpace(typeof(JavaScriptErrorSuppressor)), "Failed to set the window.onerror handler. The specified document is invalid.");
                return;
            }

            try
            {
                HtmlElement windowErrorHandlerElement = document.CreateElement("script");
                windowErrorHandlerElement.SetAttribute("type", "text/javascript");
                //Script block to define a function to always return true which always suppress the specified Javascript error.
                windowErrorHandlerElement.InnerText = "function PW_Explorer_Portal_ErrorSuppressor() { return true; } \n window.onerror = PW_Explorer_Portal_ErrorSuppressor;";

                // Insert it in the <head> section of the document using the appendChild method;
                HtmlElementCollection headElements = document.GetElementsByTagName("head");
                foreach (HtmlElement e in headElements)
                {
                    e.AppendChild(windowErrorHandlerElement);
                }
            }
            catch(Exception ex)
            {
                LogUtils.LogError(LogUtils.GetMyNameSpace(typeof(JavaScriptErrorSuppressor)), "Failed to set the window.onerror handler. Exception: {0}", ex);
            }
        }

        private static Mode SupressionMode
        {
            get
            {
                if (!s_suppressionMode.HasValue)
                {
                    s_suppressionMode = Mode.DialogBoxSuppression;
                    try
                    {
                        // You can manage the specified script error suppression mode off or on via the mode values which are stored into this regkey.
                        object mode = Registry.GetValue("HKEY_LOCAL_MACHINE\\" + ConnectIntegration.Utils.Environment.ConnectIntegrationRegistryKeyPath, "PortalScriptErrorSuppressionMode", null);
                        if (null != mode && Enum.IsDefined(typeof(Mode), mode))
                        {
                            s_suppressionMode = (Mode)mode;
                        }
                    }
                    catch (Exception ex)
                    {
                        LogUtils.LogError(LogUtils.GetMyNameSpace(typeof(JavaScriptErrorSuppressor)), "Failed to determine the value of error suppression mode. Exception: {0}", ex);
                    }
                }

                return s_suppressionMode.Value;
            }
        }
    }
}
