/*
 * Injects a script into a loaded HTML document that swallows page JavaScript errors, unless a
 * machine-wide registry switch turns this off. Enable first checks the cached switch, then the
 * document, and then adds the script to the document head. It logs on every failure path rather
 * than throwing.
 */
using System;
using ConnectProjectsIntegration.Ui.Utils;
using Microsoft.Win32;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
{
    internal static class JavaScriptErrorSuppressor
    {
        /// <summary>
        /// Tri-state cache that stays null until the registry has been read once, then holds the
        /// result for the rest of the process.
        /// </summary>
        private static bool? s_suppressionAllowed = null;

        public static void Enable(dynamic document)
        {
            if (false == SuppressionAllowed)
            {
                Logging.LogDebug(Logging.GetMyNameSpace(typeof(JavaScriptErrorSuppressor), "Enable"), "Portal JavaScript error suppression is disabled.");
                return;
            }

            if (null == document)
            {
                Logging.LogError(Logging.GetMyNameSpace(typeof(PortalBrowser), "Enable"), "Failed to suppress JavaScript errors for the current HTML document. The specified document is invalid.");
                return;
            }

            try
            {
                dynamic fscmd = document.CreateElement("script");
                fscmd.type = "text/javascript";
                // A window.onerror handler that returns true marks the error as handled, so the
                // browser skips its default error reporting.
                fscmd.text = "function PW_Explorer_Portal_ErrorSuppressor() { return true; } \n window.onerror = PW_Explorer_Portal_ErrorSuppressor;";
                document.head.appendChild(fscmd);
            }
            catch (Exception ex)
            {
                Logging.LogError(Logging.GetMyNameSpace(typeof(PortalBrowser), "Enable"), "Failed to suppress JavaScript errors for the current HTML document. Exception: {0}", ex );
            }
        }

        private static bool SuppressionAllowed
        {
            get
            {
                if (null == s_suppressionAllowed)
                {
                    // Because the default is set to true before the read, a missing value or a
                    // registry failure leaves suppression on.
                    s_suppressionAllowed = true;

                    try
                    {
                        object scriptErrorSuppressionOffSwitch = Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + Utils.Environment.ConnectProjectsRegistryKeyPath, "PortalScriptErrorSuppressionOff", null);
                        // Only a non-zero integer value disables suppression: a DWORD 1 turns it
                        // off, while 0, a string such as "1" or no value at all keep it on.
                        if (scriptErrorSuppressionOffSwitch is int && 0 != (int)scriptErrorSuppressionOffSwitch)
                        {
                            s_suppressionAllowed = false;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logging.LogError(Logging.GetMyNameSpace(typeof(JavaScriptErrorSuppressor), "SuppressionAllowed"), "Failed to check script suppression OFF switch. Exception: {0}", ex);
                    }
                }
                return s_suppressionAllowed.Value;
            }
        }
    }
}
