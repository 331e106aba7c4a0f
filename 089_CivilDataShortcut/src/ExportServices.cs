using System;
using System.IO;
using System.Text;
using ODMAManagedArx.MgdUtils;
using ProjectWise.Integrations.Common.Utils;

namespace CivilDataShortcut
{
    /// <summary>
    /// The services that the Civil plug-in hands to the hook of the Civil export dialog (Presentation.ExportHook;
    /// written from its callers, the module's native side was not kept): the DMS folder selection for the source and
    /// destination folders, a working folder's DMS location, the integration's state, and, while the export settings
    /// window shows, the WPF window hook (its seed files shown by their DMS location) and the DMS file selection in the
    /// host's file dialogs.
    /// </summary>
    internal class ExportServices : Presentation.IExportServices
    {
        private const int ODM_DMS_DEFINED = 5;
        private const int DOCUMENTOPEN_ReadOnly = 1;
        private const uint ODMACL_ProcessInApp = 3;
        private const int ODMACL_NotFound = -186;
        // the client's folder selection fetches the folder's documents into its working folder
        private const uint FetchFolderDocuments = 1;
        // the file name combo box of the host's (standard) file dialog
        private const int FileNameCombo = 1148;

        private WinHooks m_wpfWindowHook;
        private WinHooks m_fileSelectionHook;
        private string m_selectedFile = "";

        /// <summary>The user picks a DMS folder: its working folder (with its documents fetched when asked); FromDisk where
        /// the user chose the host's own folder selection.</summary>
        public Presentation.PwDialogResult SelectFolder(string intialPath, bool fetchFolderContent, out string selectedPath)
        {
            string folderOdmaId, workingFolder;
            uint result = SelectDmsFolder(fetchFolderContent, out folderOdmaId, out workingFolder);
            selectedPath = result == 0 ? workingFolder : intialPath;
            if (result == ODMACL_ProcessInApp)
                return Presentation.PwDialogResult.FromDisk;
            return result == 0 ? Presentation.PwDialogResult.OK : Presentation.PwDialogResult.Cancel;
        }

        /// <summary>The client's folder selection: 0 and the folder's ODMA id and working folder where the user picked
        /// one, else what the client answered.</summary>
        internal static uint SelectDmsFolder(bool fetchFolderContent, out string folderOdmaId, out string workingFolder)
        {
            StringBuilder folder = new StringBuilder(255);
            StringBuilder path = new StringBuilder("ODM_PW_FULLPATH", 1024);
            uint flags = fetchFolderContent ? FetchFolderDocuments : 0;
            uint result = DmsServices.NativeMethods.odmaSelectFolder(folder, ref flags);
            if (result == 0 && DmsServices.NativeMethods.odmaFolderGetInfo(folder.ToString(), ODM_DMS_DEFINED, path, path.Capacity) != 0)
                result = unchecked((uint)ODMACL_NotFound);
            folderOdmaId = folder.ToString();
            workingFolder = result == 0 ? path.ToString() : null;
            return result;
        }

        /// <summary>Sets the DMS file selection in the host's file dialogs; the local copy picked through it last (empty
        /// before), until Reset.</summary>
        public string IntegrateFileSelection()
        {
            if (m_fileSelectionHook == null)
                m_fileSelectionHook = new WinHooks(new DmsFileSelectionHook(this));
            return m_selectedFile;
        }

        public void Reset()
        {
            if (m_fileSelectionHook != null)
                m_fileSelectionHook.Dispose();
            m_fileSelectionHook = null;
            m_selectedFile = "";
        }

        /// <summary>The DMS location of a working folder (of a file's folder), ending with a separator; empty for a folder
        /// outside the DMS.</summary>
        public string GetDmsMonikerByFolderPath(string localPath)
        {
            if (string.IsNullOrEmpty(localPath))
                return "";
            string folder = Directory.Exists(localPath) ? localPath : Path.GetDirectoryName(localPath);
            string actualPath;
            string folderOdmaId = WDManager.Dms.GetDmsLocationByFolderPath(Path.Combine(folder ?? "", "filename"), out actualPath);
            string moniker = string.IsNullOrEmpty(folderOdmaId) ? "" : WDManager.Dms.GetFolderMoniker(folderOdmaId);
            return moniker.Length == 0 ? "" : moniker + "\\";
        }

        public bool IsIntegrationEnabled()
        {
            return WDManager.Dms.IsDmsEnabled() && WDManager.Dms.IsLoggedIn();
        }

        public void EnableHook()
        {
            if (m_wpfWindowHook == null)
                m_wpfWindowHook = new WinHooks(new WpfWindowHook());
        }

        public void DisableHook()
        {
            if (m_wpfWindowHook != null)
                m_wpfWindowHook.Dispose();
            m_wpfWindowHook = null;
        }

        // A file dialog that the host shows picks its file in the DMS: the client's selection dialog fetches a copy of
        // the document (closed again), and the host's dialog is filled with it.
        private class DmsFileSelectionHook : IHook
        {
            private readonly ExportServices m_services;

            public DmsFileSelectionHook(ExportServices services)
            {
                m_services = services;
            }

            public WinHooks WinHook { get; set; }

            public void ProcessWindow(IntPtr hWnd)
            {
                if (!Win32.IsDialog(hWnd) || Win32.GetDlgItem(hWnd, FileNameCombo) == IntPtr.Zero)
                    return;
                StringBuilder path = new StringBuilder(1024);
                StringBuilder odmaId = new StringBuilder(255);
                int mode = DOCUMENTOPEN_ReadOnly;
                if (DmsServices.NativeMethods.documentSelectAndOpen(path, path.Capacity, ref mode, 0, null, "") != 0)
                    return;
                if (DmsServices.NativeMethods.GetOdmaIdByLocalPath(path.ToString(), odmaId))
                    DmsServices.NativeMethods.odmaDocumentClose(odmaId.ToString(), true);
                m_services.m_selectedFile = path.ToString();
                FileNameHook fill = new FileNameHook(FileNameCombo) { FileNameToSelect = path.ToString() };
                using (new WinHooks(fill))
                    fill.ProcessWindow(hWnd);
            }
        }
    }
}
