/*
 * Acts as the Revit external application entry point. At startup it records the client install
 * folder from the registry and registers an assembly resolver. It then creates the inner
 * application with the main window handle, caches the Windows culture code, stops a child
 * RevitWorker process when running under a "pwc" parent, and forwards startup. The resolver loads
 * plugin and satellite resource assemblies from the parent folder of this assembly's directory,
 * and uses the cached culture code and install folder to pick paths. Shutdown forwards to the
 * inner application and removes the resolver.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using System;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Web.Script.Serialization;
using ProjectPlugin.Utils;
using System.Management;
using Microsoft.Win32;
using System.Xml;
using System.Diagnostics;

namespace ProjectPlugin
{
    [Regeneration(RegenerationOption.Manual)]
    [Transaction(TransactionMode.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class RevitApplication : IExternalApplication
    {
        #region public properties
        /// <summary>
        /// Folder holding this assembly; the resolver derives most load paths from its parent
        /// folder.
        /// </summary>
        public static string AssemblyDirectory => 
            Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

        #endregion

        #region private members
        /// <summary>
        /// Stays null until OnStartup runs, which is why OnShutdown checks it before forwarding.
        /// </summary>
        private Application _app = null;
        private string _currentCultureName;
        /// <summary>
        /// Static install folder set by FindConnectClientInstall; it stays null when the registry
        /// key or its "Location" value is absent, which disables ConnectEnvironment and the
        /// storage-assembly branch of the resolver.
        /// </summary>
        static string connectClientInstall = null;

        #endregion

        #region public methods
        private void InitCulture()
        {
            // Cached once at startup; the resolver compares it to "en" and uses it as a subfolder
            // name, e.g. "de" leads to a lookup in ...\de\.
            _currentCultureName = Dms.Provider.CurrentWinCultureCode;
        }

        void FindConnectClientInstall()
        {
            // Reads from the machine-wide hive; a missing key leaves connectClientInstall
            // unchanged.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Bentley\BentleyDesktopClient\Install"))
            {
                if (null == key)
                    return;
                connectClientInstall = key.GetValue("Location", null) as string;
            }
        }


        internal static int? ConnectEnvironment
        {
            get
            {
                // Every failure path yields null: no install folder, no config file, no matching
                // node or attribute, a non-integer value, or any exception thrown while loading or
                // parsing the XML.
                try
                {
                    if (string.IsNullOrEmpty(connectClientInstall))
                        return null;
                    string configFile = Path.Combine(connectClientInstall, "Bentley.Connect.Client.exe.config");
                    if (!File.Exists(configFile))
                        return null;
                    XmlDocument xd = new XmlDocument();
                    xd.Load(configFile);
                    XmlNode node = xd.SelectSingleNode("//appSettings");
                    if (null == node)
                        return null;
                    XmlElement xmlElement = (XmlElement)node.SelectSingleNode("//add[@key='BUDDI_REGION_CODE']");
                    if (null == xmlElement)
                        return null;
                    XmlAttribute att = xmlElement.Attributes["value"];
                    if (null == att)
                        return null;
                    int region = 0;
                    // For an entry such as add key='BUDDI_REGION_CODE' value='102', this returns
                    // 102; a value of "abc" fails TryParse and falls through to null.
                    if (int.TryParse(att.Value, out region))
                        return region;
                }
                catch { }
                return null;
            }
        }

        public Result OnStartup(UIControlledApplication application)
        {
            // Runs before the resolver is registered so the storage branch of the resolver can see
            // the install folder.
            FindConnectClientInstall();
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            _app = new Application(application.MainWindowHandle);
            // Sets the culture before the inner application's startup, so resource lookups made
            // during that startup use the real culture code.
            InitCulture();
            StopRevitWorker();
            _app.OnStartup(application);
            return Result.Succeeded;
        }

        /// <summary>
        /// Uses WMI to find this process's parent. Only when the parent's name is "pwc" does it
        /// kill the first RevitWorker process whose parent is this process. Errors are logged and
        /// never propagated, so startup continues.
        /// </summary>
        void StopRevitWorker()
        {
            try
            {
                Process prc = Process.GetCurrentProcess();
                var mngmtObjectSearcher = new ManagementObjectSearcher("select ParentProcessId from Win32_Process where ProcessId=" + prc.Id);
                
                ManagementObjectCollection mngmtObjectCollection = mngmtObjectSearcher.Get();
                if (0 == mngmtObjectCollection.Count)
                    return;
                
                foreach(ManagementObject queryObj in mngmtObjectCollection)
                {
                    // The parent id comes back as a WMI property value and is parsed from its
                    // string form.
                    int parentProcessId = int.Parse(queryObj["ParentProcessId"].ToString());
                    Process parentPrc = Process.GetProcessById(parentProcessId);
                    if ("pwc" != parentPrc.ProcessName.ToLower())
                        return;
                    // Only the first result is examined; a parent whose name is not "pwc" ends the
                    // method without touching any worker.
                    break;
                }
                
                foreach (Process prcWorker in Process.GetProcessesByName("RevitWorker"))
                {
                    // Reuses the same searcher by swapping its query to ask for each candidate
                    // worker's parent.
                    mngmtObjectSearcher.Query.QueryString = "select ParentProcessId from Win32_Process where ProcessId=" + prcWorker.Id;

                    foreach (ManagementObject queryObj in mngmtObjectSearcher.Get())
                    {
                        if (int.Parse(queryObj["ParentProcessId"].ToString()) == prc.Id)
                        {
                            prcWorker.Kill();
                            // Blocks until the killed worker has exited, so startup continues only
                            // after it is gone; the return stops the search after one match.
                            prcWorker.WaitForExit();
                            Dms.Provider.WriteDebug("RevitWorker process stopped");
                            return;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                Dms.Provider.WriteDebug("Cannot stop RevitWorker process: " + ex.Message);
            }
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            if (null != _app)
                _app.OnShutdown(application);
            // Removal works with a new delegate instance because delegate equality compares the
            // target object and method.
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            return Result.Succeeded;
        }

        /// <summary>
        /// To find localized resource, when satellite assembly under specific localized folder is not loaded correctly.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // Any requested name containing "resources" takes the satellite branch. That branch
            // returns null when the culture is "en" or the file is missing, so the runtime's
            // normal failure applies.
            if(args.Name.ToLower().Contains("resources"))
            {
                string filePath; 
                // The order of these checks matters: "pwdiprojectpresentation" and
                // "pwdiproject.revit" both begin with "pwdiproject", so they must be tested before
                // the general "pwdiproject" prefix.
                if (args.Name.ToLower().StartsWith("pwdiprojectpresentation") && _currentCultureName != "en")
                {
                    filePath = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, _currentCultureName, "pwdiprojectpresentation.resources.dll");
                    return File.Exists(filePath) ? Assembly.LoadFrom(filePath) : null;
                }
                else if (args.Name.ToLower().StartsWith("issuespresentation") && _currentCultureName != "en")
                {
                    filePath = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, _currentCultureName, "issuespresentation.resources.dll");
                    return File.Exists(filePath) ? Assembly.LoadFrom(filePath) : null;
                }
                else if (args.Name.ToLower().StartsWith("pwdiproject.revit") && _currentCultureName != "en")
                {
                    // Takes the simple name before the first comma. For example,
                    // "PwdiProject.Revit.resources, Version=..., Culture=de" becomes
                    // AssemblyDirectory\de\PwdiProject.Revit.resources.dll, which is this
                    // assembly's own folder rather than its parent.
                    filePath = args.Name.Split(new char[] { ',' })[0] + ".dll";
                    filePath = Path.Combine(AssemblyDirectory, _currentCultureName, filePath);
                    return File.Exists(filePath) ? Assembly.LoadFrom(filePath) : null;
                }
                else if (args.Name.ToLower().StartsWith("pwdiproject") && _currentCultureName != "en")
                {
                    filePath = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, _currentCultureName, "pwdiproject.resources.dll");
                    return File.Exists(filePath) ? Assembly.LoadFrom(filePath) : null;
                }
                else if (args.Name.ToLower().StartsWith("projectstorageapi") && _currentCultureName != "en")
                {
                    filePath = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, _currentCultureName, "projectstorageapi.resources.dll");
                    return File.Exists(filePath) ? Assembly.LoadFrom(filePath) : null;
                }
                else
                    return null;
            }
            else
            {
                // Non-resource assemblies are loaded from the parent folder without an existence
                // check, so a missing file makes LoadFrom throw instead of returning null.
                string parentPath = Directory.GetParent(AssemblyDirectory).FullName;
                if (args.Name.ToLower().StartsWith("pwdiprojectpresentation"))
                    return Assembly.LoadFrom(Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, "pwdiprojectpresentation.dll"));
                else if (args.Name.ToLower().StartsWith("pwdiproject"))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "pwdiproject.dll"));
                else if (args.Name.ToLower().StartsWith("dmsinterfaces"))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "dmsinterfaces.dll"));
                else if (args.Name.ToLower().StartsWith("documentformat.openxml"))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "DocumentFormat.OpenXml.dll"));
                else if (args.Name.ToLower().StartsWith("issuesprovider"))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "IssuesProvider.dll"));
                else if (args.Name.ToLower().StartsWith("issuespresentation"))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "IssuesPresentation.dll"));
                else if (args.Name.StartsWith("Bentley.Recommendation.API1", StringComparison.InvariantCultureIgnoreCase))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "Bentley.Recommendation.API1.dll"));
                else if (args.Name.StartsWith("Bentley.Connect.Client.API", StringComparison.InvariantCultureIgnoreCase))
                    return Assembly.LoadFrom(Path.Combine(parentPath, "Bentley.Connect.Client.API.dll"));
                else
                {
                    // The parent folder is tried first and this assembly's own folder second; if
                    // neither file exists, control falls through to the null return.
                    if (args.Name.ToLower().StartsWith("xceed.wpf.toolkit"))
                    {
                        string filePath1 = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, "xceed.wpf.toolkit.dll");
                        string filePath2 = Path.Combine(AssemblyDirectory, "xceed.wpf.toolkit.dll");
                        if (File.Exists(filePath1))
                            return Assembly.LoadFrom(filePath1);
                        else if (File.Exists(filePath2))
                            return Assembly.LoadFrom(filePath2);
                    }
                    if(args.Name.ToLower().StartsWith("microsoft.windowsazure.storage"))
                    {
                        // Loads only when an install folder was found at startup, and loads from
                        // the PwdiProject subfolder of the parent folder, not from the install
                        // folder itself.
                        if (!string.IsNullOrEmpty(connectClientInstall))
                            return Assembly.LoadFrom(Path.Combine(parentPath, @"PwdiProject\Microsoft.WindowsAzure.Storage.dll"));
                    }

                    // Null tells the runtime this handler cannot supply the assembly, so the load
                    // fails normally.
                    return null;
                }
            }
        }
        #endregion
    }
}
