/*
 * Acts as the Revit external application that prepares the environment for an inner Application
 * object and then hands startup and shutdown to it. OnStartup reads the desktop client's install
 * folder from the registry, hooks an assembly-resolve handler, creates the inner Application,
 * records the culture code, stops a worker child process, and only then delegates startup. The
 * static install path and the culture field are shared state: the resolve handler and the
 * config-file region lookup both read them. OnShutdown delegates first and then unhooks the
 * resolver.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using System.Xml;

using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;

using DmsApi.Interfaces;

using Microsoft.Win32;

using ProjectPlugin.Utils;

namespace ProjectPlugin
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class RevitApplication : IExternalApplication
    {
        #region Public members

        /// <summary>
        /// Folder of the executing plugin assembly. Most dependencies are resolved from its parent
        /// folder, but the pwdiproject.revit satellite files are resolved from this folder itself.
        /// </summary>
        public static string AssemblyDirectory
        {
            get
            {
                var assemblyFileName = Assembly.GetExecutingAssembly().Location;
                return Path.GetDirectoryName(assemblyFileName);
            }
        }

        #endregion

        #region Private members
        private Application _app;
        /// <summary>
        /// Culture code read once at startup. A value of "en" makes the resolver decline every
        /// satellite resource request.
        /// </summary>
        private string _currentCultureName;

        private void InitCulture()
        {
            _currentCultureName = Dms.Provider.CurrentWinCultureCode;
        }
        #endregion

        public RevitApplication()
        { }

        #region Members related with ConnectClient region loading
        /// <summary>
        /// Install folder of the desktop client. It stays null when the registry key or its
        /// Location value is missing, or when that value is not a string. It is static so the
        /// static region properties and the resolver can read it.
        /// </summary>
        private static string connectClientInstall = null;

        private void FindConnectClientInstall()
        {
            using (var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Bentley\BentleyDesktopClient\Install"))
            {
                if (null == key) return;
                connectClientInstall = key.GetValue("Location", null) as string;
            }
        }

        /// <summary>
        /// Region code in which the config-file value takes priority. For example, config value 102
        /// with registry value 0 gives 102. The registry is only read when the config step returns
        /// null, which it always does before FindConnectClientInstall has run.
        /// </summary>
        internal static int? ConnectEnvironment
        {
            get
            {
                var buddi = BuddiCodeCfgVal;
                if (buddi.HasValue) return buddi;

                return BuddiCodeRegVal;
            }
        }

        /// <summary>
        /// Returns the integer parsed from a string registry value. It gives null when the root is
        /// null, the key or value is absent, the value is empty or not a string (e.g. a DWORD), the
        /// text is not an integer, or any exception occurs.
        /// </summary>
        private static int? GetNumericRegValue(RegistryKey rootKey, string keyPath, string keyName)
        {
            if (null != rootKey)
            {
                try
                {
                    using (var alternateKey = rootKey.OpenSubKey(keyPath))
                    {
                        if (null == alternateKey) return null;

                        var regVal = alternateKey.GetValue(keyName, null) as string;
                        if (string.IsNullOrEmpty(regVal)) return null;

                        var buddiValue = 0;
                        if (int.TryParse(regVal, out buddiValue)) return buddiValue;
                    }
                }
                catch { }
            }

            return null;
        }

        private static int? BuddiCodeRegVal
        {
            get
            {
                // The per-user value wins over the machine-wide one.
                var val = GetNumericRegValue(Registry.CurrentUser, @"Software\Bentley", "BuddiRegionCode");
                if (val.HasValue) return val;

                return GetNumericRegValue(Registry.LocalMachine, @"SOFTWARE\Bentley", "BuddiRegionCode");
            }
        }

        /// <summary>
        /// Reads the region code from the client's .exe.config XML. Any missing piece along the
        /// way, a parse failure or an exception yields null.
        /// </summary>
        private static int? BuddiCodeCfgVal
        {
            get
            {
                try
                {
                    if (string.IsNullOrEmpty(connectClientInstall)) return null;

                    var configFileName = Path.Combine(connectClientInstall, "Bentley.Connect.Client.exe.config");
                    if (!File.Exists(configFileName)) return null;

                    var xml = new XmlDocument();
                    xml.Load(configFileName);

                    var nodeAppSettings = xml.SelectSingleNode(@"//appSettings");
                    if (null == nodeAppSettings) return null;

                    // Because this XPath starts with //, it matches the first add element with
                    // that key anywhere in the document. The appSettings check only requires that
                    // such a node exists.
                    var nodeBuddiCode = (XmlElement)nodeAppSettings.SelectSingleNode(@"//add[@key='BUDDI_REGION_CODE']");
                    if (null == nodeBuddiCode) return null;

                    var val = nodeBuddiCode.Attributes["value"];
                    if (null == val) return null;

                    var buddiValue = 0;
                    if (int.TryParse(val.Value, out buddiValue)) return buddiValue;
                }
                catch { }

                return null;
            }
        }
        #endregion

        public Result OnStartup(UIControlledApplication application)
        {
            // The install path must be set before the handler can resolve the storage assembly,
            // which depends on it.
            FindConnectClientInstall();
            // The handler is registered before the inner Application is constructed, so assembly
            // loads triggered from here on reach it.
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;

            _app = new Application(IntPtr.Zero);

            InitCulture();

            StopRevitWorker();

            // Delegation happens last, after culture and worker cleanup, and success is always
            // reported.
            _app.OnStartup(application);
            return Result.Succeeded;
        }

        /// <summary>
        /// Acts only when this process was started by a parent named pwc (case-insensitive). It
        /// then kills the first RevitWorker whose parent is this process and waits for it to exit.
        /// Failures are logged, never thrown.
        /// </summary>
        private void StopRevitWorker()
        {
            try
            {
                var curProc = Process.GetCurrentProcess();

                var searchPPP = new ManagementObjectSearcher(
                    "select ParentProcessId from Win32_Process where ProcessId=" + curProc.Id);

                var ppp = searchPPP.Get();
                // An empty WMI result means the parent cannot be determined, so nothing is
                // stopped.
                if (0 == ppp.Count) return;

                foreach (var p in ppp)
                {
                    var o = p;
                    var parentProcId = int.Parse(o["ParentProcessId"].ToString());
                    var parentProc = Process.GetProcessById(parentProcId);

                    // Only the first result row is examined: any other parent name returns, and a
                    // pwc parent breaks out to continue.
                    if ("pwc" != parentProc.ProcessName.ToLower()) return;
                    break;
                }

                foreach (var proc in Process.GetProcessesByName("RevitWorker"))
                {
                    // The same searcher is reused by swapping its query to ask for each worker's
                    // parent.
                    searchPPP.Query.QueryString = "select ParentProcessId from Win32_Process where ProcessId=" + proc.Id;
                    var pppRevit = searchPPP.Get();

                    foreach (var p in pppRevit)
                    {
                        var o = p;
                        var parentProcId = int.Parse(o["ParentProcessId"].ToString());
                        if (parentProcId != curProc.Id) continue;

                        // Only one matching worker is stopped; the return skips any others.
                        proc.Kill();
                        proc.WaitForExit();

                        Dms.Provider.WriteDebug("RevitWorker process stopped");
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                Dms.Provider.WriteDebug("Cannot stop RevitWorker process: " + ex.Message);
            }
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            // The inner Application is null if OnStartup never got that far, so the null check
            // avoids delegating to it.
            if (null != _app) _app.OnShutdown(application);
            AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
            return Result.Succeeded;
        }

        /// <summary>
        /// Maps a failed load to a file by case-insensitive name prefix. Names containing
        /// "resources" take the satellite path under a culture folder; other names map to fixed
        /// DLLs in the parent folder. Returning null leaves the load failure to the runtime.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            if (args.Name.ToLower().Contains("resources"))
            {
                string resourceName;

                // This more specific prefix must be tested before the plain pwdiproject prefix,
                // which would also match it.
                if (args.Name.ToLower().StartsWith("pwdiprojectpresentation") && _currentCultureName != "en")
                {
                    resourceName = Path.Combine(
                            Directory.GetParent(AssemblyDirectory).FullName,
                            _currentCultureName,
                            "pwdiprojectpresentation.resources.dll");

                    return File.Exists(resourceName) ? Assembly.LoadFrom(resourceName) : null;
                }

                if (args.Name.ToLower().StartsWith("issuespresentation") && _currentCultureName != "en")
                {
                    resourceName = Path.Combine(
                            Directory.GetParent(AssemblyDirectory).FullName,
                            _currentCultureName,
                            "issuespresentation.resources.dll");

                    return File.Exists(resourceName) ? Assembly.LoadFrom(resourceName) : null;
                }

                if (args.Name.ToLower().StartsWith("issuesprovider") && _currentCultureName != "en")
                {
                    resourceName = Path.Combine(
                            Directory.GetParent(AssemblyDirectory).FullName,
                            _currentCultureName,
                            "issuesprovider.resources.dll");

                    return File.Exists(resourceName) ? Assembly.LoadFrom(resourceName) : null;
                }

                // The file name is taken from the request. For example,
                // "PwdiProject.Revit.resources, Culture=de" with culture "de" looks for
                // AssemblyDirectory\de\PwdiProject.Revit.resources.dll.
                if (args.Name.ToLower().StartsWith("pwdiproject.revit") && _currentCultureName != "en")
                {
                    resourceName = args.Name.Split(',')[0] + ".dll";
                    resourceName = Path.Combine(AssemblyDirectory, _currentCultureName, resourceName);

                    return File.Exists(resourceName) ? Assembly.LoadFrom(resourceName) : null;
                }

                if (args.Name.ToLower().StartsWith("pwdiproject") && _currentCultureName != "en")
                {
                    resourceName = Path.Combine(
                            Directory.GetParent(AssemblyDirectory).FullName,
                            _currentCultureName,
                            "pwdiproject.resources.dll");

                    return File.Exists(resourceName) ? Assembly.LoadFrom(resourceName) : null;
                }

                // Resource requests for any other assembly, or any request under "en", are
                // declined.
                return null;
            }

            // The parent of the plugin folder is the shared root for non-resource dependencies.
            var rootLocation = Directory.GetParent(AssemblyDirectory).FullName;

            if (args.Name.ToLower().StartsWith("pwdiprojectpresentation"))
                return Assembly.LoadFrom(Path.Combine(
                        Directory.GetParent(AssemblyDirectory).FullName,
                        "pwdiprojectpresentation.dll"));

            // This prefix also catches non-resource names such as pwdiproject.revit, mapping them
            // to pwdiproject.dll, so pwdiprojectpresentation is tested before it.
            if (args.Name.ToLower().StartsWith("pwdiproject")) return Assembly.LoadFrom(Path.Combine(rootLocation, "pwdiproject.dll"));

            if (args.Name.ToLower().StartsWith("dmsinterfaces")) return Assembly.LoadFrom(Path.Combine(rootLocation, "dmsinterfaces.dll"));

            if (args.Name.ToLower().StartsWith("documentformat.openxml")) return Assembly.LoadFrom(Path.Combine(rootLocation, "DocumentFormat.OpenXml.dll"));

            if (args.Name.ToLower().StartsWith("issuesprovider")) return Assembly.LoadFrom(Path.Combine(rootLocation, "IssuesProvider.dll"));

            if (args.Name.ToLower().StartsWith("issuespresentation")) return Assembly.LoadFrom(Path.Combine(rootLocation, "IssuesPresentation.dll"));

            // Uses an invariant-culture case-insensitive comparison instead of lowercasing the
            // name.
            if (args.Name.StartsWith("Bentley.Connect.Client.API", StringComparison.InvariantCultureIgnoreCase)) return Assembly.LoadFrom(Path.Combine(rootLocation, "Bentley.Connect.Client.API.dll"));

            // Served only when the client install path is known. The file comes from the
            // PwdiProject subfolder of the root.
            if (args.Name.ToLower().StartsWith("microsoft.windowsazure.storage") && !string.IsNullOrEmpty(connectClientInstall)) return Assembly.LoadFrom(Path.Combine(rootLocation, @"PwdiProject\Microsoft.WindowsAzure.Storage.dll"));

            return null;
        }
    }
}
