/*
 * Finds the idodma_mgd.dll module through the ProjectWise Explorer registry entries, builds one
 * shared DMS provider from it on first use, and routes documents the provider reports as opened.
 * Because the DocumentOpened handler is attached only when Provider is first read, no
 * opened-document events are handled before that. Non-project files go to classic integration,
 * while project files go to the project manager and then to the project browser.
 */
using System.IO;
using DmsApi;
using DmsApi.Interfaces;
using Microsoft.Win32;
using System;

namespace ProjectPlugin.Utils
{
    public static class Dms
    {
        /// <summary>
        /// Walks each version subkey and returns the first whose PathName\bin folder holds the
        /// module; for example, a PathName of X gives X\bin\idodma_mgd.dll. Returns null when no
        /// subkey matches.
        /// </summary>
        static private string GetIdodmaMgdPath(string moduleToSearch = "idodma_mgd.dll")
        {
            using (var registryKey = Registry.LocalMachine.OpenSubKey(@"Software\Bentley\ProjectWise Explorer"))
            {
                if (null != registryKey)
                {
                    foreach (string ver in registryKey.GetSubKeyNames())
                    {
                        using (var ver_key = registryKey.OpenSubKey(ver))
                        {
                            if (null == ver_key)
                                continue;
                            var pathName = ver_key.GetValue("PathName") as string;
                            if (null == pathName)
                                continue;
                            var path = Path.Combine(pathName, "bin");
                            var sourcePath = Path.Combine(path, moduleToSearch);
                            if (File.Exists(sourcePath))
                                return sourcePath;
                        }
                    }
                }
            }
            return null;
        }
        public static IDmsProvider Provider
        {
            get
            {
                // Created only once; if the module is missing, this throws, and the next access
                // tries again because s_provider is still null.
                if (null == s_provider)
                {
                    string dmaPath = GetIdodmaMgdPath();
                    if (null == dmaPath)
                        throw new Exception("Dms Provider cannot be found");
                    s_provider =
                        ProviderFactory.CreateProvider(dmaPath, "PwIntegrationProvider.Provider");
                    s_provider.Initiliase(DmsAppName, Application.MainWindow);
                    s_provider.EnableCaching = true;
                    s_provider.DocumentOpened += provider_DocumentOpened;
                }
                return s_provider;
            }
        }
        private static string DmsAppName = "PWRevitProject";
        private static IDmsProvider s_provider;
        static void provider_DocumentOpened(object sender, DocumentOpenedEventArgs e)
        {
            string fileName = Provider.DocumentInfo.GetFileName(e.DocumentOdmaid);
            // The extension check ignores case; any file not ending in .PwdiProj goes to classic
            // integration instead of the project manager.
            if (!fileName.ToLower().EndsWith(".PwdiProj".ToLower()))
            {
                Utils.ClassicIntegration.TryOpenDocument(e.DocumentOdmaid, e.IsReadOnly,false);
                return;
            }
            // The handler returns quietly if the project fails to open or no current project
            // results.
            if (!Application.Instance.ProjectDocManager.OpenProject(e.DocumentOdmaid, Application.Instance.ProjectViewModel.RecentListViewModel, false))
                return;
            if (Application.Instance.ProjectDocManager.CurrentProject == null)
                return;
            if (Application.Instance.ProjectDocManager.CurrentProject.CheckedOut)
                Application.Instance.ProjectDocManager.CurrentProject.EndUpdate(false, true);
            // With an active Revit document, the dockable project pane is shown; without one, the
            // separate ProjectBrowser window is shown instead, and only if it is not already
            // visible.
            if (Application.Instance.UIApp.ActiveUIDocument != null)
            {
                Autodesk.Revit.UI.DockablePane pane = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);
                if (!pane.IsShown())
                    pane.Show();
            }
            else
            {
                if (Application.Instance.ProjectBrowser.Visibility != System.Windows.Visibility.Visible)
                    Application.Instance.ProjectBrowser.Show(Application.Instance.ProjectViewModel);
            }
        }

    }



}
