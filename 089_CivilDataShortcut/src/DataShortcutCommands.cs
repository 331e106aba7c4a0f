using System.Collections.Generic;
using System.IO;
using System.Windows;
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
        /// active drawing's) that are only unpacked folders.</summary>
        [CommandMethod("dsimport")]
        public static void ImportProjects()
        {
            string folder = CurrentProject != null ? CurrentProject.WorkingDirectory.Folder : null;
            Document doc = AcCoreApp.DocumentManager.MdiActiveDocument;
            if (folder == null && doc != null)
                folder = Path.GetDirectoryName(doc.Name);
            if (folder == null)
                return;
            string actualPath;
            string dmsFolder = WDManager.Dms.GetDmsLocationByFolderPath(Path.Combine(folder, "filename"), out actualPath);
            if (string.IsNullOrEmpty(dmsFolder))
                return;
            var wd = new WorkingDirectory(folder, dmsFolder);
            wd.Reload();
            WDManager.WriteLog("dsimport: " + wd.Projects.Count + " project(s) in " + folder);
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
            if (CurrentProject.UpdateAllDataShortcutDWGs() != UpdateResult.NoUpdates)
                CurrentProject.UpdatePackage();
        }
    }
}
