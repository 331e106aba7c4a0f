/*
 * Hooks this extension into AutoCAD's load and unload cycle. The constructor subscribes to the
 * application menu's Opening event, which later installs a wrapping MenuCommandHandler. Initialize
 * registers an assembly resolver for the sessionfilemgr assemblies and this assembly's localized
 * resources, applies the Windows culture to the resource class, and unloads one stale menu group
 * from the support folder. Terminate undoes this in reverse: it detaches the menu hook, puts back
 * the original command handler and closes the sheet set databases. The resolver reads
 * Properties.Resources.Culture, so it relies on Initialize having set that culture first.
 */
using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.Globalization;

using Autodesk.Windows;
using Autodesk.AutoCAD.Customization;
using Autodesk.AutoCAD.ApplicationServices;

using AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx
{
    internal class ExtApp : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {
        /// <summary>
        /// Name of the global configuration property that SessionFileManagerPallete.ps_Save writes
        /// the palette's visibility to, which is why it is public.
        /// </summary>
        public const string s_sShowSFMPropperty = @"showsessionfilemanager";
        /// <summary>
        /// Kept lowercase because CurrentDomain_AssemblyResolve compares it against lowercased
        /// assembly names.
        /// </summary>
        private const string SessionFileManagerModuleName = @"sessionfilemgr";
        /// <summary>
        /// Marker that picks out satellite resource assemblies, e.g. "sessionfilemgr.resources,
        /// Culture=de, ...".
        /// </summary>
        private const string ResourcesFileID      = @"resources";
        private const string DLLExtension = @".dll";

        /// <summary>
        /// All thread-safe operations require several assemblies which can dramatically increase startup time,
        /// that's why we decided to initialize thread-safe APIs on Menu opening for the first time.
        /// </summary>
        private EventHandler<EventArgs> m_pMenuOpeningHandler;
        /// <summary>
        /// Stays null until the menu first opens; once set, Terminate uses it to give the menu back
        /// the handler it replaced.
        /// </summary>
        private MenuCommandHandler      m_MenuHandler;

        public ExtApp()
        {
            // Stored in a field so that Terminate can unsubscribe this same delegate instance.
            m_pMenuOpeningHandler = new EventHandler<EventArgs>(AppMenuOpening);
            ComponentManager.ApplicationMenu.Opening += m_pMenuOpeningHandler;
        }

        /// <summary>
        /// Installs the wrapper the first time the menu opens. It installs it again if other code
        /// has since replaced the menu's handler with something that is not a MenuCommandHandler.
        /// </summary>
        private void AppMenuOpening(object sender, EventArgs e)
        {
            //Check wether m_MenuHandler was already called before
            if ( (m_MenuHandler != null)
              && (ComponentManager.ApplicationMenu.CommandHandler is MenuCommandHandler)
            )
            {
                // Skips the swap only when a wrapper was already made and the menu still holds
                // one; without this check, each opening would wrap the wrapper.
                return;
            }

            // The current handler is passed in so the wrapper holds it and can later return it.
            m_MenuHandler = new MenuCommandHandler(ComponentManager.ApplicationMenu.CommandHandler);
            ComponentManager.ApplicationMenu.CommandHandler = m_MenuHandler;
        }

        /// <summary>
        /// Walks the loaded menu groups through late-bound reflection and unloads the first group
        /// whose menu file lies under the support base folder but is not the current localized menu
        /// file. For example, with the base folder &lt;AppData&gt;\AutoCAD\support and the menu
        /// &lt;base&gt;\de\idacad24_1menu.cuix, a group loaded from &lt;base&gt;\en\... is
        /// unloaded.
        /// </summary>
        public void UnloadMenuIfWrong()
        {
            try
            {
                string strBaseDir = PWLocaleMgr.GetSupportBaseDirPath();
                string strMenuFileName = PWLocaleMgr.GetMenuFilePath();

                // MenuGroups is reached only as an object here, so Count is read by reflection,
                // once, before the loop starts.
                for (int count = (int)(Autodesk.AutoCAD.ApplicationServices.Application.MenuGroups).GetType().InvokeMember(
                                                            "Count", BindingFlags.GetProperty, null,
                                                            Autodesk.AutoCAD.ApplicationServices.Application.MenuGroups, null),
                                                            i = 0;
                                                            i < count;
                                                            i++)
                {
                   object menuGroupObj = (Autodesk.AutoCAD.ApplicationServices.Application.MenuGroups).GetType().InvokeMember(
                                                            "Item", BindingFlags.InvokeMethod, null,
                                                            Autodesk.AutoCAD.ApplicationServices.Application.MenuGroups, new object[] { i });

                    string menuGroupFileName = menuGroupObj.GetType().InvokeMember(
                                                            "MenuFilename", BindingFlags.GetProperty, null,
                                                            menuGroupObj, null).ToString();

                   // Both prefix tests are case-insensitive because each side is lowercased.
                   if (   (menuGroupFileName.ToLower().StartsWith(strBaseDir.ToLower()))
                       && (!menuGroupFileName.ToLower().StartsWith(strMenuFileName.ToLower())))
                   {
                      menuGroupObj.GetType().InvokeMember("Unload", BindingFlags.InvokeMethod, null, menuGroupObj, null);
                      odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Unloading " + menuGroupFileName);
                      // Opens the main customization file named by MENUNAME and removes the
                      // unloaded file from its partial-file list.
                      CustomizationSection cs = new CustomizationSection(AcadApp.GetSystemVariable("MENUNAME").ToString() + ".cuix");
                      if (cs.PartialCuiFiles.Contains(menuGroupFileName))
                      {
                         cs.PartialCuiFiles.Remove(menuGroupFileName);
                         // The change is saved through each workspace's CustomizationSection.
                         foreach (Workspace ws in cs.Workspaces)
                             ws.CustomizationSection.Save();
                      }
                      // Setting WSCURRENT to its own value re-applies the current workspace after
                      // the unload.
                      AcadApp.SetSystemVariable("WSCURRENT", AcadApp.GetSystemVariable("WSCURRENT"));
                      // At most one group is unloaded per call, and the loop never keeps indexing
                      // a collection it has just changed.
                      break;
                   }
                } 

            }
            catch (System.Exception Ex)
            {
                // Failures are only logged, so a menu problem does not stop Initialize from
                // finishing.
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "UnloadMenuIfWrong exception:" + Ex.Message);
            }
        }

        /// <summary>
        /// The same resolver serves both normal loads and reflection-only loads.
        /// </summary>
        protected static void AddAssemblyResolveHandler()
        {
            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += CurrentDomain_AssemblyResolve;
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        /// <summary>
        /// Handles only names that start with the sessionfilemgr prefix or with this assembly's own
        /// name; for any other name it returns null and leaves the load to the runtime's default
        /// failure.
        /// </summary>
        protected static Assembly CurrentDomain_AssemblyResolve(Object sender, ResolveEventArgs args)
        {
            Assembly resultingAssembly = null;
            string sModulePath = "";
            // Comparisons use this lowercased copy, while the file name is cut from args.Name so
            // its original casing is kept.
            String sAssemblyName = args.Name.ToLower();

            if (   sAssemblyName.StartsWith(SessionFileManagerModuleName)
                || sAssemblyName.StartsWith(typeof(ExtApp).Assembly.GetName().Name.ToLower()))
            {
                // This culture name, e.g. "de-de", becomes the subfolder that satellite assemblies
                // are loaded from.
                String sCultureName = Properties.Resources.Culture.Name.ToLower();

                // Example: "SessionFileMgr.resources, Version=..., Culture=de" becomes
                // "SessionFileMgr.resources.dll".
                String sModuleFileName = args.Name.Substring(0, sAssemblyName.IndexOf(',')) + DLLExtension;

                if (sAssemblyName.StartsWith(SessionFileManagerModuleName))
                {
                    // Buffer of 255 characters that getInstallPath fills with the installation
                    // folder.
                    StringBuilder asPath = new StringBuilder(255);
                    odmaClient.getInstallPath(asPath);

                    if (sAssemblyName.Contains(ResourcesFileID))
                    {
                        // For the neutral "en" culture no path is built, so null is returned and
                        // the main assembly's own resources are used.
                        if ("en" != sCultureName)
                        {
                            sModulePath = Path.Combine(asPath.ToString(), sCultureName);
                            sModulePath = Path.Combine(sModulePath, sModuleFileName);
                        }
                    }
                    else
                    {
                        // Non-resource sessionfilemgr assemblies are loaded from the root of the
                        // install folder.
                        sModulePath = Path.Combine(asPath.ToString(), sModuleFileName);
                    }
                }
                else
                {
                    // For this assembly, only non-"en" satellite resources are resolved, from a
                    // culture subfolder next to the assembly.
                    if ((sAssemblyName.Contains(ResourcesFileID)) && ("en" != sCultureName))
	                {
                        String sCurDir = Path.GetDirectoryName(typeof(ExtApp).Assembly.CodeBase);

                        // CodeBase is a file URI, so the directory taken from it still carries the
                        // scheme prefix; that prefix is stripped here to get a plain folder path.
                        sCurDir = sCurDir.Replace("file:\\", "");
                        sModulePath = Path.Combine(sCurDir, sCultureName);
                        sModulePath = Path.Combine(sModulePath, sModuleFileName);
	                }
                }
            }

            // An empty path means the request was not handled, and null is returned.
            if (!string.IsNullOrEmpty(sModulePath))
            {
                if (File.Exists(sModulePath))
                {
                    try
                    {
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Resolving assembly, loading from " + sModulePath);
                        // A missing file or a load error is logged and returns null instead of
                        // throwing out of the resolver.
                        resultingAssembly = Assembly.LoadFrom(sModulePath);
                    }
                    catch (Exception ex)
                    {
                        odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Failed resolving managed part module because of " + ex.ToString());
                    }
                }
                else
                {
                    odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Failed resolving managed part module because file " + sModulePath + " is not found");
                }
            }

            return resultingAssembly;
        }

        /// <summary>
        /// Order matters here: the resolver must be in place and the culture set before
        /// UnloadMenuIfWrong and the resource lookups can pull in localized assemblies.
        /// </summary>
        public void Initialize()
        {
            try
            {
                AddAssemblyResolveHandler();

                CultureInfo culture = new CultureInfo(odmaClient.GetWinCultureCode());
                // Apply culture that supportsfor a given locale
                Properties.Resources.Culture = culture;

                //It is better then nothing.
                //I cannot unload module with in Initialize, nor can I delay it somehow.
                UnloadMenuIfWrong();

                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "ODMA Managed Arx is loaded");

                AcadApp.UserConfigurationManager.OpenGlobalSection();
            }
            catch (System.Exception Ex)
            {
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "ARX initialisation exception:" + Ex.Message);
            }
        }

        public void Terminate()
        {
            try
            {
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "ODMA Managed Arx is terminating");

                if (m_pMenuOpeningHandler != null)
                {
                    ComponentManager.ApplicationMenu.Opening -= m_pMenuOpeningHandler;
                }

                if (m_MenuHandler != null)
                {
                    // Puts back the command handler that was active before the wrapper replaced
                    // it.
                    m_MenuHandler.ReturnInitialHandler();
                }


                // When the sheet set manager singleton exists, its databases are closed before it
                // is disposed.
                if (null != SheetSetMgr.Instance)
                {
                    odmaClient.RemoveWM_Quit();
                    SheetSetMgr.Instance.CloseAllDatabases(true);
                    SheetSetMgr.Instance.Dispose();
                }
                GC.Collect();
            }
            catch (System.Exception Ex)
            {
                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "ARX terminating exception:" + Ex.Message);
            }
        }

    }
}
