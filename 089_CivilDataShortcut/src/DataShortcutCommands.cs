using System.Collections.Generic;
using System.IO;
using System.Windows;
using CivilDataShortcut.Presentation.DsResolve;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace CivilDataShortcut
{
    /// <summary>
    /// The commands of the data-shortcut panel's buttons (CivilPluginServices.Load): the data-shortcut project's
    /// open, import, export and repair, through the data-shortcut library and the DMS services it was handed.
    /// </summary>
    public static class DataShortcutCommands
    {
        /// <summary>The data-shortcut project opened from the DMS in this session.</summary>
        public static DataShortcutProject CurrentProject { get; private set; }

        /// <summary>Opens a data-shortcut project that the user picks in the DMS: its package is fetched and unpacked
        /// into the working folder, and it becomes the working folder's current project. A document that is no
        /// project is told and closed again.</summary>
        [CommandMethod("dsopenproject")]
        public static void OpenProject()
        {
            List<string> selected = WDManager.Dms.SelectAndOpenDocuments(LocalizedStrings.OpenProjectDescription, "*" + DataShortcutProject.Ext);
            if (selected.Count == 0)
                return;
            string package = WDManager.Dms.GetFilePathByOdmaid(selected[0]);
            DataShortcutProject project = DataShortcutProject.OpenByDMSPRJ(package);
            if (project == null)
            {
                MessageBox.Show(string.Format(LocalizedStrings.NotAProject, Path.GetFileName(package)), LocalizedStrings.PWCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                WDManager.Dms.UnlockDocument(selected[0]);
                return;
            }
            project.WorkingDirectory.CurrentProjectId = project.ID;
            project.WorkingDirectory.CurrentProject = project;
            CurrentProject = project;
            WDManager.WriteLog("dsopenproject: " + project.Name + " opened from " + selected[0]);
        }

        /// <summary>Imports into the DMS the data-shortcut projects of the working folder (the current project's, else the
        /// active drawing's) that are only unpacked folders; where the active drawing is in a local working folder, its
        /// projects are imported into that DMS working folder, with their shortcuts' source drawings.</summary>
        [CommandMethod("dsimport")]
        public static void ImportProjects()
        {
            Document doc = AcCoreApp.DocumentManager.MdiActiveDocument;
            string drawingFolder = doc == null ? null : Path.GetDirectoryName(doc.Name);
            string folder = CurrentProject != null ? CurrentProject.WorkingDirectory.Folder : drawingFolder;
            if (folder == null)
                return;
            string actualPath;
            string dmsFolder = WDManager.Dms.GetDmsLocationByFolderPath(Path.Combine(folder, "filename"), out actualPath);
            if (string.IsNullOrEmpty(dmsFolder))
                return;
            WorkingDirectory wd = new WorkingDirectory(folder, dmsFolder);
            wd.Reload();
            WDManager.WriteLog("dsimport: " + wd.Projects.Count + " project(s) in " + folder);
            if (drawingFolder == null || !string.IsNullOrEmpty(WDManager.Dms.GetDmsLocationByFolderPath(Path.Combine(drawingFolder, "filename"), out actualPath)))
                return;
            WorkingDirectory local = new WorkingDirectory(drawingFolder);
            local.Reload();
            foreach (DataShortcutProject project in local.Projects.Values)
                WDManager.WriteLog("dsimport: " + project.Name + (ImportProject(project, wd) == null ? " not imported" : " imported into " + dmsFolder));
        }

        // A local project imported into the DMS working folder (StartImportProject, FinishImportProject): the source
        // drawing of each shortcut is imported into the DMS folder; those not found the user resolves in the resolution
        // window (a new document from another source, or an existing one). A project that is already a document of its
        // name in the DMS folder is not imported again.
        private static DataShortcutProject ImportProject(DataShortcutProject project, WorkingDirectory target)
        {
            if (WDManager.Dms.GetOdmaidByFilename(Path.Combine(target.Folder, project.Name + DataShortcutProject.Ext)).Length > 0)
                return null;
            DataShortcutProject imported = project.StartImportProject(target);
            if (imported == null)
                return null;
            Dictionary<string, string> changedPaths = new Dictionary<string, string>();
            Dictionary<string, string> documents = new Dictionary<string, string>();
            List<DsResolveItemVm> unresolved = new List<DsResolveItemVm>();
            foreach (DataShortcut ds in imported.Shortcuts)
            {
                if (!changedPaths.ContainsKey(ds.Filename) && File.Exists(ds.Filename))
                    ImportSource(ds.Filename, ds.Filename, target.DmsFolder, changedPaths, documents);
                if (changedPaths.ContainsKey(ds.Filename))
                    Relink(ds, changedPaths[ds.Filename], documents);
                else
                    unresolved.Add(new DsResolveItemVm(ds));
            }
            if (unresolved.Count > 0 && !Resolve(imported, unresolved, target, changedPaths, documents))
                return null;
            foreach (DataShortcut ds in imported.Shortcuts)
            {
                ds.ParentAlignmentPath = imported.UpdatePathByMap(ds.ParentAlignmentPath, changedPaths);
                ds.ParentAlignmentGeometryFileName = imported.UpdatePathByMap(ds.ParentAlignmentGeometryFileName, changedPaths);
            }
            if (!imported.FinishImportProject(changedPaths))
                return null;
            WDManager.Dms.RegisterDataShortcutReference(imported.ODMAID, imported.GetReferenceInformation());
            foreach (string odmaId in documents.Values)
            {
                WDManager.Dms.RegisterProjectAssotiation(imported.ODMAID, odmaId);
                WDManager.Dms.UnlockDocumentSilent(odmaId);
            }
            target.Projects[imported.ID] = imported;
            return imported;
        }

        // a source drawing made a document of the DMS folder: its local copy takes the place of the source path
        private static void ImportSource(string initialPath, string source, string dmsFolder, Dictionary<string, string> changedPaths, Dictionary<string, string> documents)
        {
            string odmaId = WDManager.Dms.ImportDocument(dmsFolder, source, true, true, true, false);
            if (odmaId.Length == 0)
                return;
            changedPaths[initialPath] = WDManager.Dms.GetFilePathByOdmaid(odmaId);
            documents[changedPaths[initialPath]] = odmaId;
        }

        private static void Relink(DataShortcut ds, string localCopy, Dictionary<string, string> documents)
        {
            ds.Filename = localCopy;
            ds.ReferenceODMAID = documents[localCopy];
            ds.DWGRelPath = DataShortcutProject.GetRelativePathForDMSDocument(Path.GetFullPath(localCopy));
        }

        // the resolution window for the shortcuts whose source was not found: each becomes a new document of the DMS
        // folder the user picks (from the source the user browses to), or takes a DMS document the user picks
        private static bool Resolve(DataShortcutProject imported, List<DsResolveItemVm> items, WorkingDirectory target,
                                    Dictionary<string, string> changedPaths, Dictionary<string, string> documents)
        {
            Presentation.DsResolve.DsResolve dialog = new Presentation.DsResolve.DsResolve();
            dialog.VM = new DsResolveVm(imported, items, dialog, BrowseToNewInDms, BrowseToExistingInDms);
            if (dialog.ShowDialog() != true || dialog.VM.IsCancelImport)
                return false;
            foreach (DsResolveItemVm item in items)
            {
                if (item.IsCreateNew && !string.IsNullOrEmpty(item.PathToNew))
                    ImportSource(item.InitialFilePath, item.OrigFilePath, item.OdmaId, changedPaths, documents);
                else if (item.IsFromExisting && !string.IsNullOrEmpty(item.PathToExisting))
                {
                    changedPaths[item.InitialFilePath] = item.LocalPath;
                    documents[item.LocalPath] = item.OdmaId;
                }
                if (changedPaths.ContainsKey(item.InitialFilePath))
                    Relink(item.DataShortcut, changedPaths[item.InitialFilePath], documents);
            }
            return true;
        }

        private static bool BrowseToNewInDms(Window owner, DsResolveItemVm item)
        {
            string folderOdmaId, workingFolder;
            if (ExportServices.SelectDmsFolder(false, out folderOdmaId, out workingFolder) != 0)
                return false;
            item.OdmaId = folderOdmaId;
            item.LocalPath = Path.Combine(workingFolder, item.OrigFileName);
            item.PwFolderPath = WDManager.Dms.GetFolderMoniker(folderOdmaId);
            item.PathToNew = item.PwFolderPath + "\\" + item.OrigFileName;
            return true;
        }

        private static bool BrowseToExistingInDms(Window owner, DsResolveItemVm item)
        {
            List<string> selected = WDManager.Dms.SelectAndOpenDocuments(Presentation.LocalizedStrings.DsResolve_ResolveDataShortcut, "*.dwg");
            if (selected.Count == 0)
                return false;
            item.OdmaId = selected[0];
            item.LocalPath = WDManager.Dms.GetFilePathByOdmaid(selected[0]);
            item.PathToExisting = WDManager.Dms.GetFileMoniker(selected[0]);
            return true;
        }

        /// <summary>Exports the current project to the DMS: its package is rebuilt from the project folder and checked in.</summary>
        [CommandMethod("dsexport")]
        public static void ExportProject()
        {
            if (CurrentProject == null || CurrentProject.IsLocal)
                return;
            CurrentProject.UpdatePackage();
            WDManager.Dms.UnlockDocument(CurrentProject.ODMAID);
        }

        /// <summary>Repairs the current project's data shortcuts: their source drawings are found again through their
        /// DMS references, and the package is rebuilt when a path changed.</summary>
        [CommandMethod("dsrepair")]
        public static void RepairReferences()
        {
            if (CurrentProject == null)
                return;
            // the host's question about further broken references is cancelled: the repair takes all of them
            using (new ODMAManagedArx.MgdUtils.WinHooks(new TaskDialogSelectiveCancelerHook()))
            {
                if (CurrentProject.UpdateAllDataShortcutDWGs() != UpdateResult.NoUpdates)
                    CurrentProject.UpdatePackage();
            }
        }
    }
}
