/*
 * Writes a per-user FEATURE_BROWSER_EMULATION registry value, named after the current executable,
 * that matches the IE major version read from the machine registry, so hosted WebBrowser controls
 * use that rendering mode. Install looks up the version, maps it to a mode number, resolves the
 * process file name and writes the DWORD. Success is cached so later calls return at once, while
 * any failure is logged and returns false, so the next call tries again.
 */
using System;
using Microsoft.Win32;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
{
    /// <summary>
    /// Fix to ensure the WebBrowser control renders with the latest Internet Explorer engine.
    /// For more information see: http://msdn.microsoft.com/en-us/library/ee330730%28v=vs.85%29.aspx#browser_emulation
    /// </summary>
    internal static class WebBrowserEmulationFix
    {
        /// <summary>
        /// Set only after a successful registry write.
        /// </summary>
        private static bool s_fixInstalled = false;

        /// <summary>
        /// Ensure the WebBrowser control renders with the latest Internet Explorer engine.
        /// </summary>
        public static bool Install()
        {
            if( s_fixInstalled )
            {
                return true;
            }

            int ieEmulationRenderModeKey = 0; // Internet Explorer standard mode

            // A version string whose major part is 11 gives 11000. A major version outside 8 to
            // 11, including 0 from a failed lookup, keeps the mode at 0.
            int ieMajorVersion = GetInternetExplorerVersion().Major;
            switch( ieMajorVersion )
            {
                case 8:
                    ieEmulationRenderModeKey = 8000;
                    break;
                case 9:
                    ieEmulationRenderModeKey = 9000;
                    break;
                case 10:
                    ieEmulationRenderModeKey = 10000;
                    break;
                case 11:
                    ieEmulationRenderModeKey = 11000;
                    break;
            }

            var processName = GetCurrentProcessFileName();
            // An empty name would write the key's default value, so Install stops here and reports
            // failure instead.
            if( string.IsNullOrEmpty( processName ) )
            {
                Utils.Logging.LogError( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "Install" ), "Failed to update FEATURE_BROWSER_EMULATION. Failed to determine the file name of the current process." );
                return false;
            }

            try
            {
                // Registry.SetValue creates the key if it is absent. The value name is only the
                // file name, so the setting applies to any executable with that name for the
                // current user.
                Registry.SetValue( @"HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION",
                                    processName,
                                    ieEmulationRenderModeKey,
                                    RegistryValueKind.DWord );
            }
            catch( Exception ex )
            {
                Utils.Logging.LogError( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "Install" ), "Failed to update FEATURE_BROWSER_EMULATION. Exception: {0}", ex );
                return false;
            }
            Utils.Logging.LogInfo( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "Install" ), "FEATURE_BROWSER_EMULATION has been updated: {0} = {1}", processName, ieEmulationRenderModeKey );
            s_fixInstalled = true;
            return true;
        }

        private static string GetCurrentProcessFileName()
        {
            try
            {
                var process = System.Diagnostics.Process.GetCurrentProcess();
                if( null != process )
                {
                    // GetFileName drops the directory, so a main module at ...\Tool.exe yields
                    // Tool.exe.
                    return System.IO.Path.GetFileName( process.MainModule.FileName );
                }
                else
                {
                    Utils.Logging.LogError( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "GetCurrentProcessFileName" ), "Failed to determine current process file name. Current process is null." );
                }
            }
            catch( Exception ex )
            {
                Utils.Logging.LogError( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "GetCurrentProcessFileName" ), "Failed to determine current process file name. Exception: {0}", ex );
                // Failures yield an empty string, which Install checks before writing.
                return "";
            }
            return "";
        }

        private static Version GetInternetExplorerVersion()
        {
            try
            {
                string id = @"HKEY_LOCAL_MACHINE\Software\Microsoft\Internet Explorer";
                var version = Registry.GetValue( id, "svcVersion", null ) ?? Registry.GetValue( id, "Version", null );
                if( version is string )
                {
                    return Version.Parse( version as string );
                }
            }
            catch( Exception ex )
            {
                Utils.Logging.LogWarning( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "GetInternetExplorerVersion" ), "Failed to determine IE version. Exception: {0}", ex );
            }

            Utils.Logging.LogWarning( Utils.Logging.GetMyNameSpace( typeof( WebBrowserEmulationFix ), "GetInternetExplorerVersion" ), "Failed to determine IE version." );
            return new Version( 0, 0, 0, 0 );
        }
    }
}
