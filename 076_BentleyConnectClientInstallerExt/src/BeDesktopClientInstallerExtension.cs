/*
 * Hooks into a WiX Burn bootstrapper application to add process shutdown before apply and program
 * launching after setup. Register keeps the BootstrapperApplication, subscribes to ApplyBegin,
 * ApplyComplete and Shutdown, and writes two string variables into the shared SetupModel. At
 * ApplyBegin it asks each running client instance to exit by starting its own executable with
 * "-shutdown", then force-kills the client and a fixed list of licensing processes. At Shutdown,
 * for install-like planned actions with .NET 4.6.2 or later present and no suppression variable
 * set, it starts each semicolon-separated post-install program. Register must run before anything
 * else, because every log call goes through the stored Application.
 */
namespace Bentley.Connect.Client.Installer.Extensions
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Management;
    using System.Runtime.InteropServices;
    using System.Text;
    using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
    using WixBA = WixInstallBA.WixInstallBA;
    using System.Reflection;
    using Microsoft.Win32;

    /// <summary>
    /// Attaches to the host through Register; one instance holds the BootstrapperApplication that
    /// event wiring and every log message depend on.
    /// </summary>
    internal class BeDesktopClientInstallerExtension : WixInstallBA.IBeBootstrapperApplication
    {
        #region Members

        /// <summary>
        /// Cached log prefix; null until ExtensionName is first read, then fixed for the life of
        /// the instance.
        /// </summary>
        private string m_extensionName;

        #endregion

        #region Properties

        private string ExtensionName
        {
            get
            {
                if (m_extensionName == null)
                {
                    // Frame 0 is this getter and frame 1 is its caller, LogMessage, so the cached
                    // value is this class's type name, giving log lines such as
                    // "BeDesktopClientInstallerExtension - BENTLEY BOOTSTRAPPER REGISTER".
                    StackTrace stackTrace = new StackTrace();
                    m_extensionName = stackTrace.GetFrame(1).GetMethod().DeclaringType.Name;
                }

                return m_extensionName;
            }
        }

        /// <summary>
        /// Set only by Register; LogMessage dereferences it, so logging before Register throws a
        /// NullReferenceException.
        /// </summary>
        private BootstrapperApplication Application
        {
            get;
            set;
        }

        #endregion

        #region Public Instance Methods

        public void Register(BootstrapperApplication baApplication)
        {
            // Has to be assigned before the subscriptions and before the first LogMessage call,
            // which reads Application.Engine.
            Application = baApplication;
            Application.ApplyBegin += Application_ApplyBegin;
            Application.ApplyComplete += baApplication_ApplyComplete;
            Application.Shutdown += Application_Shutdown;

            LogMessage(LogLevel.Standard, "BENTLEY BOOTSTRAPPER REGISTER");
            LogMessage(LogLevel.Standard, "Setting BeBundleUIlevel={0} ({1})", (int)Application.Command.Display, Application.Command.Display);

            // Stores the integer value of the Display enum as a decimal string, not the enum name,
            // so bundle conditions compare it as a number.
            WixBA.SetupModel.SetStringVariable("BeBundleUIlevel", string.Format("{0}", (int)Application.Command.Display));

            // Ticks counts 100-nanosecond intervals of local time since the year 1, so the
            // variable holds a long run of digits that grows with each later install.
            WixBA.SetupModel.SetStringVariable("BeInstallTime", DateTime.Now.Ticks.ToString());
        }

        /// <summary>
        /// Runs as the bootstrapper shuts down; this is the only path in the shown code that leads
        /// to launching post-install programs.
        /// </summary>
        private void Application_Shutdown(object sender, ShutdownEventArgs e)
        {
            LogMessage(LogLevel.Standard, "BENTLEY BOOTSTRAPPER SHUTDOWN HOOK");

            // Tracing the DisplayInternal 

            LogMessage(LogLevel.Standard, "Detected Display Mode: \"{0}\"", Enum.GetName(typeof(Display), Application.Command.Display));

            // The planned action is read from the shared SetupModel rather than from the event
            // arguments, so it reflects what the UI planned.
            Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction action = WixBA.SetupModel.PlannedAction;
            LogMessage(LogLevel.Standard, "Detected Action: \"{0}\"", Enum.GetName(typeof(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction), action));
            LogMessage(LogLevel.Standard, "PlannedAction (as int) = {0}", Convert.ToInt32(action));

            StringBuilder launchActions = new StringBuilder();
            // Enumerating as int unboxes each LaunchAction value, so every name is logged with its
            // number to help read the "as int" line above.
            foreach (int item in Enum.GetValues(typeof(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction)))
            {
                launchActions.AppendLine(string.Format("{0} (as int) = {1}", Enum.GetName(typeof(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction), item), Convert.ToInt32(item)));
            }

            LogMessage(LogLevel.Standard, "Launch Actions \n{0}", launchActions.ToString());

            // Only these five actions launch programs; any other planned action, such as
            // Uninstall, takes the else branch and nothing is started.
            if (Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction.Install == action
                || Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction.Modify == action
                || Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction.Repair == action
                || Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction.UpdateReplace == action
                || Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction.UpdateReplaceEmbedded == action)
            {
                LogMessage(LogLevel.Standard, "Action sufficient to launch post install apps. Calling launch method...");

                // The called method applies its own .NET and suppression checks, so reaching this
                // line does not guarantee anything is launched.
                LaunchPostInstallApplication();
            }
            else
            {
                LogMessage(LogLevel.Standard, "Planned Action found to be something other than needed for Post Install Apps to launch. This action will be skipped");
            }
        }

        /// <summary>
        /// Only logs; no cleanup or launching depends on apply completion.
        /// </summary>
        void baApplication_ApplyComplete(object sender, ApplyCompleteEventArgs e)
        {
            LogMessage(LogLevel.Standard, "BENTLEY BOOTSTRAPPER COMPLETE");
        }

        /// <summary>
        /// Locates RegAsm for both bitnesses and registers the licensing API assembly for COM with
        /// a type library, once per available bitness.
        /// </summary>
        private void RegisterLCCom()
        {
            string x86 = FindRegAsm(false);
            string x64 = FindRegAsm(true);
            LogMessage(LogLevel.Standard, "RegAsm x86: {0}", x86);
            LogMessage(LogLevel.Standard, "RegAsm x64: {0}", x64);

            // determine if this is a 64-bit OS
            bool Is64bitOS = !string.IsNullOrEmpty(x64);
            LogMessage(LogLevel.Standard, "64bit system? {0}", Is64bitOS ? "yes" : "no");

            string basePath = GetInstallLocation();

            // x86 dll gets registered regardless of OS
            string apix86 = Path.Combine(Is64bitOS ? @"C:\Program Files (x86)\Common Files\Bentley Shared\CONNECTION Client\" : basePath, @"LicService\Bentley.Licensing.Client.API.dll");
            LogMessage(LogLevel.Standard, "Looking for x86 API at: {0}", apix86);
            if (File.Exists(apix86))
            {
                LogMessage(LogLevel.Standard, "x86 API dll found");
                // The path is quoted so folders with spaces stay one argument; /tlb makes RegAsm
                // also export and register a type library.
                string arguments = string.Format("\"{0}\" /tlb", apix86);
                LogMessage(LogLevel.Standard, arguments);
                // Process.Start returns without waiting, so the x64 registration below can overlap
                // with this one.
                Process.Start(x86, arguments);
            }
            else
            {
                LogMessage(LogLevel.Standard, "x86 API dll not found");

            }

            // only on 64-bit systems
            if (Is64bitOS)
            {
                // The 64-bit DLL is always taken from the registry install location.
                string apix64 = Path.Combine(basePath, @"LicService\Bentley.Licensing.Client.API.dll");
                LogMessage(LogLevel.Standard, "Looking for x64 API at: {0}", apix64);

                if (File.Exists(apix64))
                {
                    string arguments = string.Format("\"{0}\" /tlb", apix64);
                    LogMessage(LogLevel.Standard, arguments);
                    Process.Start(x64, arguments);
                }
                else
                {
                    LogMessage(LogLevel.Standard, "x64 API dll not found");
                }


            }
        }

        /// <summary>
        /// Returns the Location value under the install key in HKLM, or null when that key does not
        /// exist.
        /// </summary>
        private static string GetInstallLocation()
        {
            using (RegistryKey reg = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\BentleyDesktopClient\\Install"))
            {
                string basePath = null;
                if (reg != null)
                {
                    basePath = reg.GetValue("Location").ToString();
                    reg.Close();
                }
                return basePath;
            }
        }

        /// <summary>
        /// Returns the full path of RegAsm.exe in the first "v4*" folder under the chosen Framework
        /// root, or null when the root, a v4 folder or the executable is missing.
        /// </summary>
        private static string FindRegAsm(bool x64)
        {
            string frameworkRoot = x64 ? @"C:\Windows\Microsoft.NET\Framework64\" : @"C:\Windows\Microsoft.NET\Framework\";
            if (!Directory.Exists(frameworkRoot))
            {
                return null;
            }

            DirectoryInfo dir = new DirectoryInfo(frameworkRoot);

            // Folders are sorted by name and the first is taken; with a single "v4.0.30319" folder
            // that is the one used.
            DirectoryInfo version = dir.GetDirectories("v4*").OrderBy(d => d.Name).FirstOrDefault();
            if (version == null)
            {
                return null;
            }

            string regAsm = Path.Combine(version.FullName, "RegAsm.exe");
            if (File.Exists(regAsm))
            {
                return regAsm;
            }

            return null;
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Gate for post-install launching: it stops when .NET 4.6.2 or later is absent or
        /// NoStartPostInstall is set, and otherwise launches each configured entry in turn.
        /// </summary>
        private void LaunchPostInstallApplication()
        {
            LogMessage(LogLevel.Standard, "In {0}...", System.Reflection.MethodBase.GetCurrentMethod().Name);

            LogMessage(LogLevel.Standard, "{0}={1}", ".Net462OrGreater", IsNet462Installed());

            // The pending-reboot result is only logged and does not stop the launch.
            LogMessage(LogLevel.Standard, "{0}={1}", "PendingRebootCheck", PendingRebootCheck.IsRebootPending());

            // Reads the registry again instead of reusing the value logged above.
            if (!IsNet462Installed())
            {
                LogMessage(LogLevel.Error, ".Net 4.6.2 or later not found");

                return;
            }



            // Any non-empty value suppresses launching, including "0" or "false".
            string noStart = WixBA.SetupModel.SafeStringVariable("NoStartPostInstall");
            if (!string.IsNullOrEmpty(noStart))
            {
                LogMessage(LogLevel.Standard, "Skipping post install launch");

                return;
            }

            // Collapses doubled backslashes, so "C:\\Tools\\a.exe;D:\\b.exe" becomes
            // "C:\Tools\a.exe;D:\b.exe" before the split.
            string postInstallAppLaunch = WixBA.SetupModel.SafeStringVariable("PostInstallLaunchApplication").Replace("\\\\", "\\");

            // A trailing semicolon gives an empty entry, which LaunchPostInstallApp ignores.
            string[] postInstallApps = postInstallAppLaunch.Split(';');

            // Entries run one after another in list order, each followed by the half-second pause
            // in LaunchPostInstallApp.
            Array.ForEach(postInstallApps, LaunchPostInstallApp);
        }

        /// <summary>
        /// Starts one configured program; an empty entry does nothing, and a missing file or
        /// failure is logged without stopping later entries.
        /// </summary>
        private void LaunchPostInstallApp(string postInstallAppLaunch)
        {
            LogMessage(LogLevel.Standard, "LaunchPostInstallApplication(\"{0}\")", postInstallAppLaunch);

            if (!string.IsNullOrEmpty(postInstallAppLaunch))
            { 
                try
                {
                    // A relative entry resolves against the current directory; the existence check
                    // below uses the raw string, which resolves the same way.
                    string configuredFullFileName = Path.GetFullPath(postInstallAppLaunch);

                    LogMessage(LogLevel.Standard, "Configured post install application: \"{0}\".", configuredFullFileName);

                    if (!File.Exists(postInstallAppLaunch))
                    {
                        LogMessage(LogLevel.Error, "\"{0}\" application configured to launch after installation, but NOT FOUND.", configuredFullFileName);

                        return;
                    }

                    // Every entry gets the same argument string, because only one
                    // PostInstallLaunchApplicationArgs variable exists.
                    string arguments = WixBA.SetupModel.SafeStringVariable("PostInstallLaunchApplicationArgs");

                    // Start the post install application
                    LogMessage(LogLevel.Standard, "Launching: \"{0} {1}\"", configuredFullFileName, arguments ?? string.Empty);

                    // Starts the program without waiting for it to exit.
                    Process.Start(configuredFullFileName, arguments);

                    // Pause briefly to let the application launch
                    System.Threading.Thread.Sleep(500);
                }
                catch (Exception loopException)
                {
                    // Catches failures such as illegal path characters or a start error, so
                    // Array.ForEach goes on to the next entry.
                    LogMessage(LogLevel.Error, "Error encountered launching post install application - {0}", loopException.Message);

                }
            }
        }

        /// <summary>
        /// Indicates a whether or not a .NET 4.6.2 or later installation exists.
        /// </summary>
        /// <returns>True if the .Net 4.6.2 or later installation exists</returns>
        private static bool IsNet462Installed()
        {
            // Reads the Release value under the v4 Full setup key; a missing key means no .NET 4.x
            // full install and gives false.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Full"))
            {
                if (key == null)
                {
                    // .NET framework is not installed
                    return false;
                }

                // 394806 - Value received from table https://docs.microsoft.com/en-us/dotnet/framework/migration-guide/how-to-determine-which-versions-are-installed#to-retrieve-release-keys-by-using-c
                if ((int)key.GetValue("Release") >= 394806)
                {
                    // .Net 4.6.2 is installed
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Runs a WMI query over every Win32_Process row and returns the ExecutablePath of the row
        /// whose ProcessID matches, or null when none matches, the path is empty, or the query
        /// throws.
        /// </summary>
        public string GetProcessPath(int procID)
        {
            try
            {
                string wmiQuery = "SELECT ExecutablePath, ProcessID FROM Win32_Process";
                ManagementObjectSearcher wmiSearch = new ManagementObjectSearcher(wmiQuery);

                foreach (ManagementObject record in wmiSearch.Get())
                {

                    object procId = record["ProcessID"];
                    object exPath = record["ExecutablePath"];

                    // ExecutablePath is null for processes whose path WMI cannot read, so such
                    // rows are skipped even if the ID matches.
                    if (exPath != null)
                    {
                        // IDs are compared as strings, so 1234 matches the WMI value "1234"
                        // whatever its boxed numeric type.
                        if (procId.ToString() == procID.ToString())
                        {
                            return exPath.ToString();
                        }
                    }

                }

            }
            catch
            {

            }

            return null;

        }

        /// <summary>
        /// Asks each running client instance to exit on its own by starting that instance's
        /// executable with "-shutdown", before KillCC force-ends anything left.
        /// </summary>
        private void CloseCC()
        {
            LogMessage(LogLevel.Standard, "Starting CloseCC Action");
            string cc = "bentley.connect.client";
            // Names are matched without the ".exe" extension, and the result holds one entry per
            // running instance.
            Process[] ccProcs = Process.GetProcessesByName(cc);
            if (ccProcs == null)
            {
                LogMessage(LogLevel.Standard, "KillCC: No instances with name {0} are found");
            }
            else
            {
                foreach (var proc in ccProcs)
                {
                    try
                    {


                        // A new helper process is built for each instance and points at the same
                        // executable as that instance.
                        Process p = new Process();
                        p.StartInfo.Arguments = "-shutdown";

                        // The path comes from WMI, so each instance costs one full process scan.
                        string path = GetProcessPath(proc.Id);

                        if (path == null)
                        {

                            LogMessage(LogLevel.Standard, "Trying to Close the process failed {0}, as, cannot determine path for the process", proc.Id);
                            continue;
                        }

                        if (!File.Exists(path))
                        {
                            LogMessage(LogLevel.Standard, "Trying to Close the process failed {0}, as, as path {1} do not exist", proc.Id, path);
                            continue;
                        }

                        p.StartInfo.FileName = path;
                        p.Start();

                        // Waits at most 15000 ms for the helper started here, not for the original
                        // instance.
                        p.WaitForExit((int)TimeSpan.FromSeconds(15).TotalMilliseconds);


                    }
                    catch (Exception loopException)
                    {
                        // A failure for one instance is logged, and the loop goes on with the
                        // rest.
                        LogMessage(LogLevel.Error, "Error encountered while CloseCC - {0}", loopException.Message);

                    }
                }
            }

            LogMessage(LogLevel.Standard, "Finished CloseCC Action");

        }

        /// <summary>
        /// Force-ends every client instance still running after CloseCC; an instance that exits in
        /// between makes Kill throw, which is logged.
        /// </summary>
        private void KillCC()
        {
            LogMessage(LogLevel.Standard, "Starting KillCC Action");
            string cc = "bentley.connect.client";
            Process[] ccProcs = Process.GetProcessesByName(cc);
            if (ccProcs == null)
            {
                LogMessage(LogLevel.Standard, "KillCC: No instances with name {0} are found", cc);
            }
            else
            {
                foreach (var proc in ccProcs)
                {
                    try
                    {


                        // The path lookup is only for the log message and does not affect the
                        // kill.
                        LogMessage(LogLevel.Standard, "Trying to kill the process {0}", GetProcessPath(proc.Id) ?? "Cannot determine path");
                        proc.Kill();

                    }
                    catch (Exception loopException)
                    {
                        LogMessage(LogLevel.Error, "Error encountered while Killing CC - {0}", loopException.Message);

                    }
                }
            }

            LogMessage(LogLevel.Standard, "Finished KillCC Action");

        }


        /// <summary>
        /// Same force-kill pass as KillCC, repeated over a fixed list of six process names, one
        /// name at a time.
        /// </summary>
        private void KillLC()
        {
            LogMessage(LogLevel.Standard, "Starting Kill License Action");

            string[] proc_Kill_Names = new string[] { "bentley.licensing.activationwizard", "bentley.licensing.licensetool", "bentley.licensing.healthcheck", "bentley.licensing.service", "bentley.licensing.imsloginclient", "healthcheck" };

            foreach (var procName in proc_Kill_Names)
            {
                LogMessage(LogLevel.Standard, "Searching for {0}", procName);
                Process[] ccProcs = Process.GetProcessesByName(procName);
                if (ccProcs == null)
                {
                    LogMessage(LogLevel.Standard, "KillLC: No instances with name {0} are found", procName);
                }
                else
                {
                    foreach (var proc in ccProcs)
                    {
                        try
                        {
                            LogMessage(LogLevel.Standard, "Trying to kill the process {0}", GetProcessPath(proc.Id) ?? "Cannot determine path");
                            proc.Kill();
                        }
                        catch (Exception loopException)
                        {
                            LogMessage(LogLevel.Error, "Error encountered while Killing Proc - {0}", loopException.Message);

                        }
                    }
                }
            }

            LogMessage(LogLevel.Standard, "Finished Kill License Action");

        }




        /// <summary>
        /// Runs at the start of every apply, whatever the planned action; the graceful close comes
        /// first, then the kills end whatever remains.
        /// </summary>
        private void Application_ApplyBegin(object sender, ApplyBeginEventArgs e)
        {
            try
            {
                LogMessage(LogLevel.Standard, "Attempting to Close CC in Application_ApplyBegin");
                CloseCC();

                LogMessage(LogLevel.Standard, "Attempting to Kill CC in Application_ApplyBegin");
                KillCC();

                // Licensing processes are killed outright, with no graceful close attempt.
                KillLC();

            }
            catch (Exception loopException)
            {
                LogMessage(LogLevel.Error, "Error encountered while closing CC n Application_ApplyBegin - {0}", loopException.Message);

            }
        }

        #endregion

        #region Private Helper Methods

        /// <summary>
        /// Prefixes every message with ExtensionName and sends it to the engine log at the given
        /// level.
        /// </summary>
        private void LogMessage(LogLevel level, string format, params object[] args)
        {
            // A params call with no arguments passes an empty array, not null, so this branch only
            // runs when a caller passes null explicitly, and then the format text is logged as is.
            if (args == null)
            {
                Application.Engine.Log(level, string.Format("{0} - {1}", ExtensionName, format));
            }
            else
            {
                // For example, LogMessage(Standard, "x={0}", 5) writes
                // "BeDesktopClientInstallerExtension - x=5".
                Application.Engine.Log(level, string.Format("{0} - {1}", ExtensionName, string.Format(format, args)));
            }
        }


        #endregion
    }

    //Below 2 classes are used to check whether laptop is in restart state due to some windows update
    //Which might could yeild to unplanned configuration issues - https://docs.microsoft.com/en-us/troubleshoot/windows-server/deployment/detect-pending-restart
    public class PendingRebootCheck
    {
        /// <summary>Gets a value that indicates whether this system has a pending reboot.</summary>
        /// <returns>Returns <c>true</c> if there is any indication that this machine has a pending reboot.</returns>
        public static bool IsRebootPending()
        {
            // The checks run in this order and stop at the first true result; each one returns
            // false on any exception, so a registry error counts as no pending reboot.
            if (ArePendingFileRenameOperationsDetected() || IsRebootPendingFlagSet() || IsRebootRequiredFlagSet())
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Identifies if a pending file rename operation key is on the system.
        /// This is indicative that a file or files are in use and will be replaced upon the next Windows boot sequence.
        /// </summary>
        /// <returns>
        /// Returns <c>true</c>if a file rename is required; otherwise <c>false</c>.
        /// </returns>
        private static bool ArePendingFileRenameOperationsDetected()
        {
            try
            {
                // A missing Session Manager key gives null, the ValueExists call then throws, and
                // the catch turns that into false.
                RegistryKey sessionMgrSubKey = Registry.LocalMachine.OpenSubKey(@"System\CurrentControlSet\Control\Session Manager");

                if (sessionMgrSubKey.ValueExists("PendingFileRenameOperations"))
                {
                    // PendingFileRenameOperations is read as a string array; a value of another
                    // type gives null through "as" and counts as no pending rename.
                    var operations = sessionMgrSubKey.GetValue("PendingFileRenameOperations", null) as string[];

                    // Pending actions found
                    if ((operations != null) && (operations.Length > 0))
                    {
                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Determines whether [is reboot pending flag set].
        /// The presence of a reboot pending key generally indicates that a machine is in a pending reboot state.
        /// </summary>
        /// <returns>
        /// Returns <c>true</c> if a machine has a pending reboot; otherwise returns <c>false</c>.
        /// </returns>
        private static bool IsRebootPendingFlagSet()
        {
            try
            {
                // Only the presence of the RebootPending subkey matters, not its contents.
                RegistryKey cbsSubKey = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Component Based Servicing");

                if (cbsSubKey.SubKeyExists("RebootPending"))
                {
                    return true;
                }
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Determine whether [is reboot required flag set].
        /// The presence of this registry key indicates that this machine has a pending software update.
        /// </summary>
        /// <returns>
        /// Returns <c>true</c> if any updates rebooted; otherwise <c>false</c>.
        /// </returns>
        private static bool IsRebootRequiredFlagSet()
        {
            try
            {
                // Only the presence of the RebootRequired subkey matters; a missing parent key
                // throws and is caught, so the result is false.
                RegistryKey updates = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update");

                if (updates.SubKeyExists("RebootRequired"))
                {
                    return true;
                }
            }
            catch (Exception)
            {
            }

            return false;
        }


    }

    /// <summary>
    /// Performs suplementary functions to determine wether registry subkey exists - used in pendingreboot checks
    /// </summary>
    public static class RegistryExtensions
    {
        /// <summary>
        /// Determines whether the specified registry key subkey exists.
        /// </summary>
        /// <param name="regKey">Registry key to search.</param>
        /// <param name="subKeyName">Name of the subkey we are searching for.</param>
        /// <returns>
        /// Returns <c>true</c> if exists; otherwise <c>false</c>.
        /// </returns>
        public static bool SubKeyExists(this RegistryKey regKey, string subKeyName)
        {
            // Scans subkey names one by one, ignoring case; a key with no subkeys returns false
            // without reading any names.
            if (regKey.SubKeyCount > 0)
            {
                foreach (string subKey in regKey.GetSubKeyNames())
                {
                    if (string.Compare(subKey, subKeyName, true) == 0)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Determines whether the specified register key name exists.
        /// </summary>
        /// <param name="regKey">Registry key to find the value.</param>
        /// <param name="valueName">Registry value name to find.</param>
        /// <returns>
        /// Returns <c>true</c> if the register value exists; otherwise <c>false</c>.
        /// </returns>
        public static bool ValueExists(this RegistryKey regKey, string valueName)
        {
            // Scans value names the same way, ignoring case, so "pendingfilerenameoperations" also
            // matches.
            if (regKey.ValueCount > 0)
            {
                foreach (string name in regKey.GetValueNames())
                {
                    if (string.Compare(name, valueName, true) == 0)
                    {
                        return true;
                    }
                }
            }

            return false;
        }
    }
}
