/*
 * ExtApp is AutoCAD's entry point for this managed extension. Initialize adds assembly-resolve
 * handlers and takes the culture from Windows. It unloads stale menu CUI files, then registers the
 * resolver, command handler provider, document-activation handler, updaters and ribbon. The
 * constructor subscribes to the application menu's Opening event. The first opening installs a
 * window hook and ribbon handlers that route items by Tag to a ComponentManagerCommadHandler.
 * Terminate removes the menu and document subscriptions, unhooks the menu hook and closes the
 * sheet set databases. PWLocaleMgr builds the locale-specific menu file path under the app data
 * support folder, falling back to "en". Exceptions in Initialize, Terminate and UnloadMenuIfWrong
 * are logged, not rethrown.
 */
namespace ODMAManagedArx
{
    using System;
    using System.Collections.Generic;
    using System.Reflection;
    using System.Text;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Security.Permissions;
    using System.Diagnostics.CodeAnalysis;
    using System.Windows;
    using Microsoft.Win32;
    using Autodesk.AutoCAD.ApplicationServices;
    using System.Windows.Controls;
    using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;
    using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
    using Autodesk.AutoCAD.Runtime;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.Windows;
    using Autodesk.AutoCAD.Internal;
    using Autodesk.Windows;
    using System.Globalization;
    using Autodesk.Internal;
    using Autodesk.AutoCAD.Customization;
    using Autodesk.AutoCAD.UserControls;
    using MgdUtils;

    class ExtApp : IExtensionApplication
    {
        public const string s_sShowSFMPropperty = "showsessionfilemanager";
        private const string SessionFileManagerModuleName = "sessionfilemgr";
        private const string ResourcesFileID = "resources";
        private const string DLLExtension = ".dll";

        /// <summary>
        /// Keyed by ribbon item Tag; only COMPARE is registered, and Dictionary.Add would throw on
        /// a duplicate key.
        /// </summary>
        private Dictionary<string, ComponentManagerCommadHandler> _commandHandlers =
            new Dictionary<string, ComponentManagerCommadHandler>();

        public ExtApp()
        {
            // Subscribed when the instance is built, before Initialize runs.
            m_pMenuOpeningHandler = new System.EventHandler<System.EventArgs>(AppMenuOpening);
            ComponentManager.ApplicationMenu.Opening += m_pMenuOpeningHandler;

            // populate hooks by commands we need
            _commandHandlers.Add (DrawingCompare.CompareCommandHandler.CommandName, new DrawingCompare.CompareCommandHandler());
        }

        // the drawing tabs' hook, re-attached as a drawing is made active
        private DocumentCollectionEventHandler m_pDocumentActivatedHandler = new DocumentCollectionEventHandler(DocumentActivated);

        /// <summary>
        /// Static because the field initializer above creates the delegate, and a C# field
        /// initializer cannot refer to an instance method; re-attaches the tab hook on every
        /// activation.
        /// </summary>
        private static void DocumentActivated(Object sender, DocumentCollectionEventArgs e)
        {
            DocumentSwitchHook.ReattachHook();
        }

        #region application menu tweaks

        private System.EventHandler<System.EventArgs> m_pMenuOpeningHandler = null;
        private MenuCommandHandler m_MenuHandler = null;
        private WinHooks m_MenuHook = null;

        private System.EventHandler<Autodesk.Internal.Windows.RibbonItemExecutedEventArgs> m_ItemExecutedHandler = null;
        private System.EventHandler m_PreviewExecuteHandler = null;

        private void AppMenuOpening(Object sender, EventArgs e)
        {
            // Only the first opening sets anything up, and later openings return here once
            // m_MenuHook exists.
            if (null != m_MenuHook)
            {
                return;
            }

            m_MenuHandler = new MenuCommandHandler();
            m_MenuHook = new WinHooks(m_MenuHandler);

            if (null == m_ItemExecutedHandler)
            {
                m_ItemExecutedHandler = new EventHandler<Autodesk.Internal.Windows.RibbonItemExecutedEventArgs>(ComponentManager_ItemExecuted);
                ComponentManager.ItemExecuted += m_ItemExecutedHandler;
            }

            if (null == m_PreviewExecuteHandler)
            {
                m_PreviewExecuteHandler = new EventHandler(ComponentManager_PreviewExecute);
                ComponentManager.PreviewExecute += m_PreviewExecuteHandler;
            }
        }

        /// <summary>
        /// PreviewExecute gives the ribbon item as sender, while ItemExecuted carries it in the
        /// args. Items without a string Tag, or with an unregistered Tag, are ignored, so a handler
        /// gets WillStart before and Ended after its item runs.
        /// </summary>
        private void ComponentManager_PreviewExecute(object sender, EventArgs e)
        {
            var item = sender as RibbonItem;
            if (item == null)
                return;
            var tag = item.Tag as string;
            if (tag == null)
                return;
            ComponentManagerCommadHandler handler;
            if (_commandHandlers.TryGetValue (tag, out handler))
                handler.WillStart (sender);
        }

        private void ComponentManager_ItemExecuted (object sender, Autodesk.Internal.Windows.RibbonItemExecutedEventArgs e)
        {
            var item = e.Item;
            if (item == null)
                return;
            var tag = item.Tag as string;
            if (tag == null)
                return;
            ComponentManagerCommadHandler handler;
            if (_commandHandlers.TryGetValue (tag, out handler))
                handler.Ended (sender);
        }

        #endregion

        /// <summary>
        /// Walks the menu groups by late binding and unloads the first one whose file lies under
        /// the support folder but not under the current locale's menu path. Paths are compared as
        /// lowercased prefixes: with locale menu support\de\idacad24_1menu.cuix, a loaded
        /// support\en\idacad24_1menu.cuix matches the first prefix but not the second, so it is
        /// unloaded.
        /// </summary>
        public void UnloadMenuIfWrong()
        {
            try
            {
                string sGenInstallDir = PWLocaleMgr.GetSupportBaseDirPath ();
                string sLocalesMenu = PWLocaleMgr.GetMenuFilePath();

                int numCUIfiles = (int)AcApp.MenuGroups.GetType().InvokeMember("Count", BindingFlags.GetProperty, null, AcApp.MenuGroups, null);

                for (int i = 0; i < numCUIfiles; i++)
                {
                    // get the i-th menu file object
                    object cuiFile = AcApp.MenuGroups.GetType().InvokeMember("Item", BindingFlags.InvokeMethod, null,
                        AcApp.MenuGroups, new object[] { i });

                    // get the i-th menu file name
                    string iMenufile = cuiFile.GetType().InvokeMember("MenuFilename",
                        BindingFlags.GetProperty, null, cuiFile, null).ToString();

                    // if the cui is one of ProjectWise CUI files (in the Sheet set install dir), but its not the if the current file we need to unload it.
                    if (iMenufile.ToLower().StartsWith(sGenInstallDir.ToLower()) &&
                        !iMenufile.ToLower().StartsWith(sLocalesMenu.ToLower()))
                    {
                        cuiFile.GetType().InvokeMember("Unload", BindingFlags.InvokeMethod, null, cuiFile, null);
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Unloading " + iMenufile);

                        // try also to remove the cui file from the workspace.
                        CustomizationSection customSection = new CustomizationSection(AcCoreApp.GetSystemVariable("MENUNAME").ToString() + ".cuix");

                        // The main customization file is named from MENUNAME plus ".cuix"; the
                        // partial file is removed only if listed, and each workspace's
                        // customization section is then saved.
                        if (customSection.PartialCuiFiles.Contains(iMenufile))
                        {
                            customSection.PartialCuiFiles.Remove(iMenufile);

                            foreach (Workspace workspace in customSection.Workspaces)
                            {
                                workspace.CustomizationSection.Save();
                            }
                        }

                        // WSCURRENT is set to its own current value.
                        AcCoreApp.SetSystemVariable("WSCURRENT", AcCoreApp.GetSystemVariable("WSCURRENT"));
                        // Only one matching menu is unloaded per call.
                        break;
                    }
                }
            }
            catch ( System.Exception i_Exception )
            {
                odmaClient.NativeMethods.writeLogMessage( odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "UnloadMenuIfWrong exception:" + i_Exception.Message );        
            }
        }
        /// <summary>
        /// One handler serves both normal and reflection-only resolution.
        /// </summary>
        protected static void AddAssemblyResolveHandler ()
        {
            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += CurrentDomain_AssemblyResolve;
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        /// <summary>
        /// AutoCAD is loading the UI part of SFM as a window from a different AppDomain.
        /// It will fail to load managed resources from assemblies which are not in the
        /// same directory as mgdArx, so we need to handle the AssemblyResolve manually.
        /// </summary>
        protected static Assembly CurrentDomain_AssemblyResolve (object sender, ResolveEventArgs args)
        {
            // Only names starting with "sessionfilemgr" or with this assembly's name are handled;
            // anything else returns null so the runtime keeps searching. For example,
            // "SessionFileMgr.resources, …" under culture "de" resolves to <install
            // path>\de\SessionFileMgr.resources.dll.
            Assembly result = null;
            string pathToDll = "";
            string ourAssemblyName = args.Name.ToLower ();

            if (ourAssemblyName.StartsWith (SessionFileManagerModuleName) ||
                ourAssemblyName.StartsWith (typeof (ExtApp).Assembly.GetName ().Name.ToLower ()))
            {
                string cultureName = LocalizedStrings.Culture.Name.ToLower ();
                // The simple name is cut at the first comma, keeping its original case, and ".dll"
                // is appended; the index from the lowercased copy fits the original because both
                // strings have the same length.
                string dllFileName = args.Name.Substring (0, ourAssemblyName.IndexOf (',')) + DLLExtension;
                if (ourAssemblyName.StartsWith (SessionFileManagerModuleName))
                {
                    // A 255-character buffer that the native getInstallPath fills with the install
                    // folder.
                    StringBuilder sbAcadDir = new StringBuilder (255);
                    odmaClient.NativeMethods.getInstallPath (sbAcadDir);
                    if (ourAssemblyName.Contains (ResourcesFileID))
                    {
                        // For "en" no path is set, so the handler returns null.
                        if ("en" != cultureName)
                        {
                            // load specific culture resources
                            pathToDll = System.IO.Path.Combine (sbAcadDir.ToString (), cultureName);
                            pathToDll = System.IO.Path.Combine (pathToDll, dllFileName);
                        }
                    }
                    else
                    {
                        pathToDll = System.IO.Path.Combine (sbAcadDir.ToString (), dllFileName);
                    }
                }
                else if (ourAssemblyName.Contains (ResourcesFileID))
                {
                    if ("en" != cultureName)
                    {
                        // load specific culture resources
                        string basePath = System.IO.Path.GetDirectoryName (typeof (ExtApp).Assembly.CodeBase);
                        // CodeBase is a file URI; after GetDirectoryName turns its separators into
                        // backslashes, removing the "file:\" prefix leaves a local folder.
                        basePath = basePath.Replace ("file:\\", "");
                        pathToDll = System.IO.Path.Combine (basePath, cultureName);
                        pathToDll = System.IO.Path.Combine (pathToDll, dllFileName);
                    }
                }
            }

            // A missing file or a failed load is logged, and null is returned.
            if (!String.IsNullOrEmpty (pathToDll))
            {
                if (System.IO.File.Exists (pathToDll))
                {
                    try
                    {
                        odmaClient.NativeMethods.writeLogMessage (odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Resolving assembly, loading from " + pathToDll);
                        result = Assembly.LoadFrom (pathToDll);
                    }
                    catch (System.Exception e)
                    {
                        odmaClient.NativeMethods.writeLogMessage (odmaClient.LOGGER_SEVERITY.LOG_DEBUG,
                            "Failed resolving managed part module because of " + e.ToString ());
                    }
                }
                else
                {
                    odmaClient.NativeMethods.writeLogMessage (odmaClient.LOGGER_SEVERITY.LOG_DEBUG,
                        "Failed resolving managed part module because file " + pathToDll + " is not found");
                }
            }
            return result;
        }


        #region IExtensionApplication Members

        /// <summary>
        /// Steps run in order, and any exception skips the ones after it, e.g. a failure in
        /// OpenGlobalSection leaves the command handler provider, activation handler, updaters and
        /// ribbon unregistered.
        /// </summary>
        public void Initialize ()
        {
            try
            {
                AddAssemblyResolveHandler ();
                CultureInfo culture = new CultureInfo (odmaClient.GetWinCultureCode ());
                LocalizedStrings.Culture = culture;

                UnloadMenuIfWrong();

                odmaClient.NativeMethods.writeLogMessage( odmaClient.LOGGER_SEVERITY.LOG_DEBUG , "ODMA Managed Arx is loaded" );

                AcCoreApp.UserConfigurationManager.OpenGlobalSection();

                // what the ARX's native start registered: the assembly resolver, the command handler provider, the
                // drawing tabs' hook (re-attached as a drawing is made active), the updaters and the DMS ribbon
                AssemblyResolver.Initialise();
                ManagedServices.CommandHandlerProvider = new CommandHandlerProvider();
                AcCoreApp.DocumentManager.DocumentActivated += m_pDocumentActivatedHandler;
                SheetSetMgr.Instance.setXrefPathUpdater(new XrefUpdater());
                SheetSetMgr.Instance.setTileBlockUpdater(new TbUpdater());
                PWRibbonControl.Initialize();
                PWRibbonControl.Show(true);
            }
            catch ( System.Exception e )
            {
                odmaClient.NativeMethods.writeLogMessage( odmaClient.LOGGER_SEVERITY.LOG_DEBUG , "ARX initialisation exception:" + e.Message );        
            }
        }

        #endregion

        #region IExtensionApplication Members

        /// <summary>
        /// RemoveWM_Quit runs before the sheet set databases are closed and the manager disposed; a
        /// null SheetSetMgr.Instance skips all three.
        /// </summary>
        public void Terminate ()
        {
            try
            {
                odmaClient.NativeMethods.writeLogMessage( odmaClient.LOGGER_SEVERITY.LOG_DEBUG , "ODMA Managed Arx is terminating" );     

                if ( null != m_pMenuOpeningHandler )
                {
                    ComponentManager.ApplicationMenu.Opening -= m_pMenuOpeningHandler;
                }

                if ( null != m_MenuHook )
                {
                    m_MenuHook.UnHook ();
                }

                if ( null != SheetSetMgr.Instance )
                {
                    odmaClient.NativeMethods.RemoveWM_Quit();
                    SheetSetMgr.Instance.CloseAllDatabases(true);
                    SheetSetMgr.Instance.Dispose();
                }
                PWRibbonControl.Uninitialise();
                AcCoreApp.DocumentManager.DocumentActivated -= m_pDocumentActivatedHandler;
                AssemblyResolver.Uninitialise();

                GC.Collect();       
            }
            catch ( System.Exception e )
            {
                odmaClient.NativeMethods.writeLogMessage( odmaClient.LOGGER_SEVERITY.LOG_DEBUG , "ARX terminating exception:" + e.Message );        
            }
        }

        #endregion
    }

    /// <summary>
    /// WillStart is called from PreviewExecute and Ended from ItemExecuted, each with the event
    /// sender as parameter.
    /// </summary>
    public abstract class ComponentManagerCommadHandler
    {
        protected ComponentManagerCommadHandler()
        {
        }

        public abstract void WillStart(object parameter);

        public abstract void Ended(object parameter);
    }

    /// <summary>
    /// Helper class for getting paths to Menu cui files.
    /// </summary>
    public class PWLocaleMgr
    {
        public const string NeutralLanguage = "en"; // Neutral language (in VS terms) e.a. use Default Menu file

        /// <summary>
        /// Set on the first GetValidLocale call and never cleared, so later locale changes are not
        /// picked up.
        /// </summary>
        private static string s_sLocale;
        private static string s_sMenuFileName;

        /// <summary>
        /// Uses odmaClient's locale unless no menu file exists for it, in which case "en" is stored
        /// and a warning logged.
        /// </summary>
        private static string EnsureValidLocale ()
        {
            s_sLocale = odmaClient.GetLocale();
            if (!System.IO.File.Exists(PWLocaleMgr.GetMenuFilePath(s_sLocale)))
            {
                // handle it forcefully if someone forgot to make a default menu when packing
                s_sLocale = NeutralLanguage;
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "Failed to load menu/ribbon localized resources, loading default locale resources");
                // not returning false anywhere since we want to fail silently and preserve the current behaviour on incorrect locale settings
            }
            return s_sLocale;
        }

        public static string GetValidLocale ()
        {
            if (s_sLocale == null)
                PWLocaleMgr.EnsureValidLocale ();
            return s_sLocale;
        }

        private static string GetMenuFilePath (string locale)
        {
            string targetPath = GetSupportBaseDirPath();
            // A null locale falls back to odmaClient.GetLocale directly.
            targetPath = Path.Combine(targetPath, locale != null ? locale : odmaClient.GetLocale());
            if (string.IsNullOrEmpty(s_sMenuFileName))
                s_sMenuFileName = string.Format("idacad{0}_{1}menu.cuix", AcCoreApp.Version.Major, AcCoreApp.Version.Minor);
            targetPath = Path.Combine(targetPath, s_sMenuFileName);
            return targetPath;
        }

        public static string GetMenuFilePath ()
        {
            return GetMenuFilePath (GetValidLocale ());
        }

        public static string GetSupportBaseDirPath()
        {
            // The support base is the app data folder plus "AutoCAD\support"; menu paths hang off
            // it per locale.
            string sSpFolder = odmaClient.GetAppDataFolder();
            sSpFolder = Path.Combine(sSpFolder, "AutoCAD");
            sSpFolder = Path.Combine(sSpFolder, "support");
            return sSpFolder;
        }
    }
}
