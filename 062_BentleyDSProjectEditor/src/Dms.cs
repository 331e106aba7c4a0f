/*
 * Creates one shared DMS provider on the first read of Provider. It finds the provider's module
 * through the registry, initialises the provider against the main window handle and takes the UI
 * culture from it. The provider's DocumentOpened event is routed to the main window's view model.
 * Already-open projects are skipped, and a document that another application holds for writing can
 * be opened read-only after asking the user. Project and dwg files are opened detached in their
 * own views.
 */
using DmsApi;
using DmsApi.Interfaces;
using Microsoft.Win32;
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;

namespace Bentley.DSProjectEditor
{
    public static class Dms
    {
        private static string DmsAppName = "PWCivilProjectEditor";
        private static IDmsProvider s_provider = null;

        public static IDmsProvider Provider
        {
            get
            {
                if (s_provider == null)
                {
                    // While the module is missing, s_provider stays null and every read of
                    // Provider throws.
                    string modulePathName = GetIdodmaMgdPath("idodma_mgd.dll");
                    if (modulePathName == null)
                        throw new InvalidOperationException("Dms Provider cannot be found");
                    s_provider = ProviderFactory.CreateProvider(modulePathName, "PwIntegrationProvider.Provider");
                    // EnsureHandle creates the main window's handle if needed, so this works
                    // before the window is shown.
                    s_provider.Initiliase(DmsAppName, new WindowInteropHelper(Application.Current.MainWindow).EnsureHandle());
                    s_provider.EnableCaching = true;

                    s_provider.DocumentOpened += s_provider_DocumentOpened;
                    // The culture goes to the calling thread's UI culture and to Localisation, so
                    // resource strings follow the DMS language.
                    var culture = CultureInfo.GetCultureInfo(s_provider.CurrentWinCultureCode);
                    System.Threading.Thread.CurrentThread.CurrentUICulture = culture;
                    Localisation.Culture = culture;
                }

                return s_provider;
            }
        }

        private static void s_provider_DocumentOpened(object sender, DocumentOpenedEventArgs e)
        {
            var vm = ((MainWindow)Application.Current.MainWindow).ProjectEditorViewModel;
            if (vm.OpenedProjects.Any(v => v.ProjectModel.Document.OdmaId == e.DocumentOdmaid))
                return; // already opened

            // No cancels the open, and Yes continues with the document forced read-only.
            if (!e.IsReadOnly && DocumentUsageType.UsedForWrite == Dms.Provider.Document.IsUsedByPartner(e.DocumentOdmaid))
            {
                if (MessageBoxResult.No ==
                    MessageWindow.Show(new MvModel()
                    {
                        UpperText = Localisation.ProjectOpenInOtherApp,
                        Caption = Localisation.ProjectOpenInOtherAppCaption,
                        Buttons = MessageBoxButton.YesNo,
                        Image = MessageBoxImage.Question
                    }))
                    return;

                e.IsReadOnly = true; // force openinf file read only
            }

            string fileName = Provider.DocumentInfo.GetFileName(e.DocumentOdmaid);
            // Example: a writable open gives CheckConsistency | Detach | Instance, and a read-only
            // one gives CheckConsistency | Detach | ReadOnly.
            OpenDocumentMode mode = OpenDocumentMode.CheckConsistency | OpenDocumentMode.Detach;
            mode |= e.IsReadOnly ? OpenDocumentMode.ReadOnly : OpenDocumentMode.Instance;
            // Extensions match case-sensitively, and a file with any other extension is not
            // opened.
            if (fileName.EndsWith(".CivilDSProj"))
            {
                var doc = Provider.Storage.OpenDetached(e.DocumentOdmaid, mode);
                // A null document is retried once, and a second null is passed on to the view
                // model as is.
                if (doc == null)
                    doc =    Provider.Storage.OpenDetached(e.DocumentOdmaid, mode);
                vm.OpenProject(doc, e.IsReadOnly);
                vm.ProjectView = true;
            }
            else if (fileName.EndsWith(".dwg"))
            {
                var doc = Provider.Storage.OpenDetached(e.DocumentOdmaid, mode);
                if (doc == null)
                    doc = Provider.Storage.OpenDetached(e.DocumentOdmaid, mode);
                vm.OpenMaster(doc, e.IsReadOnly);
                vm.ExplorerView = true;
            }
        }

        /// <summary>
        /// Returns &lt;PathName&gt;\bin\&lt;module&gt;, taking PathName from an HKEY_LOCAL_MACHINE
        /// key, but only if that file exists. A missing key, value or file gives null.
        /// </summary>
        static string GetIdodmaMgdPath(string moduleToSearch = "idodma_mgd.dll")
        {
            using (RegistryKey root = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\ProjectWise\\ProjectWise Explorer"))
            {
                if (root != null)
                {
                    string pwInstalledPath = root.GetValue("PathName") as string;
                    if (pwInstalledPath != null)
                    {
                        pwInstalledPath = Path.Combine(pwInstalledPath, "bin");
                        string modulePath = Path.Combine(pwInstalledPath, moduleToSearch);
                        if (File.Exists(modulePath))
                        {
                            return modulePath;
                        }
                    }
                }
            }
            return null;
        }
    }
}
