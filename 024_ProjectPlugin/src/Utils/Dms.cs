/*
 * Lazily creates one shared document-management provider from a managed module whose folder is
 * read from the machine registry, and reacts to its document-opened event. An opened file ending
 * in .PwdiProj is opened as a project and the project browser is revealed, either as a dockable
 * pane inside an open document or as its own window. Any other file is handed to
 * ClassicIntegration.
 */
using DmsApi;
using DmsApi.Interfaces;
using Microsoft.Win32;
using PwdiProject;
using System;
using System.IO;
using System.Windows.Threading;

namespace ProjectPlugin.Utils
{
    public static class Dms
    {
        /// <summary>
        /// The application name passed to the provider when it is initialised.
        /// </summary>
        private static string DmsAppName = "PWRevitProject";

        private static IDmsProvider s_provider;
        /// <summary>
        /// Returns the module path in the "bin" folder under the PathName value of the registry
        /// key, or null when the key, the value or the file is missing.
        /// </summary>
        private static string GetIdodmaMgdPath(string moduleToSearch = "idodma_mgd.dll")
        {
            using (RegistryKey rKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\ProjectWise\\ProjectWise Explorer"))
            {
                if (rKey != null)
                {
                    string pathName = rKey.GetValue("PathName") as string;
                    if (pathName != null)
                    {
                        string path = Path.Combine(pathName, "bin");
                        string sourcePath = Path.Combine(path, moduleToSearch);
                        if (File.Exists(sourcePath))
                            return sourcePath;
                    }
                }
            }
            return null;
        }

        public static IDmsProvider Provider
        {
            get
            {
                // The first access builds, initialises and caches the provider and subscribes to
                // its event once; later accesses return the same instance.
                if (s_provider == null)
                {
                    var modulePathName = GetIdodmaMgdPath();
                    // When the module cannot be found, the field stays null, so every later access
                    // searches again and throws again.
                    if (modulePathName == null)
                        throw new InvalidOperationException("Dms Provider cannot be found");
                    s_provider = ProviderFactory.CreateProvider(modulePathName, "PwIntegrationProvider.Provider");
                    s_provider.Initiliase(DmsAppName, Application.MainWindow);
                    s_provider.EnableCaching = true;
                    s_provider.DocumentOpened += provider_DocumentOpened;
                }
                return s_provider;
            }
        }

        private static void provider_DocumentOpened(object sender, DocumentOpenedEventArgs e)
        {
            // Both sides are lowercased, so "Site.PWDIPROJ" also counts as a project file.
            if (!Provider.DocumentInfo.GetFileName(e.DocumentOdmaid).ToLower().EndsWith(".PwdiProj".ToLower()))
            {
                ClassicIntegration.TryOpenDocument(e.DocumentOdmaid, e.IsReadOnly, false);
                return;
            }
            // Stops when the project does not open or no current project results.
            if (!Application.Instance.ProjectDocManager.OpenProject(e.DocumentOdmaid, Application.Instance.ProjectViewModel.RecentListViewModel, false)) { return; }
            if (Application.Instance.ProjectDocManager.CurrentProject == null) { return; }
            // A project opened while checked out is ended through EndUpdate, with the folder sync
            // flag taken from the project.
            if (Application.Instance.ProjectDocManager.CurrentProject.CheckedOut)
            {
                Application.Instance.ProjectDocManager.CurrentProject.EndUpdate(Application.Instance.ProjectDocManager.CurrentProject.Project.SynchronizeFoldersonProjectOpen, false, true);
            }
            // With an open Revit document, the dockable pane is shown and the panels are set up
            // only when the pane was hidden; otherwise the separate project browser window is
            // shown when it is not visible.
            if (Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var pane = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);
                if (!pane.IsShown())
                {
                    pane.Show();
                    Application.Instance.SetupPanels();
                }
            }
            else
            {
                if (Application.Instance.ProjectBrowser.Visibility != System.Windows.Visibility.Visible)
                {
                    Application.Instance.ProjectBrowser.Show(Application.Instance.ProjectViewModel);
                }
            }
        }
    }
}
