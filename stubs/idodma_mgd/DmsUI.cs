// Stand-in for the DMS client's windows (log-in, select, save-as, import, check-in, ...). No window is shown:
// each dialog answers as a user who accepts what the caller proposes, and a selection dialog, which has nothing
// proposed, answers Cancel unless Provider.UI's Selection names the documents or folder to choose.
using System;
using System.Collections.Generic;
using System.IO;
using DmsApi;
using DmsApi.Interfaces;

namespace PwIntegrationProvider
{
    public class DmsUI : IDmsUI
    {
        readonly Provider m_provider;

        internal DmsUI(Provider provider)
        {
            m_provider = provider;
        }

        /// <summary>
        /// OdmaIds that the next selection dialog chooses (set by the caller that drives the stand-in)
        /// </summary>
        public List<string> Selection { get; set; }

        List<string> TakeSelection()
        {
            List<string> selection = Selection;
            Selection = null;
            return selection;
        }

        public DmsDialogResult Login()
        {
            return m_provider.Login(null) ? DmsDialogResult.OK : DmsDialogResult.NotConnected;
        }

        public DmsDialogResult SelectDocument(string title, string filter, string folderOdmaid, bool allowLocalSelection, bool allowDSSwitch, ref bool readOnlySelected, out string documentodmaid)
        {
            List<string> selected;
            DmsDialogResult result = SelectDocuments(title, filter, folderOdmaid, allowLocalSelection, allowDSSwitch, ref readOnlySelected, out selected);
            documentodmaid = result == DmsDialogResult.OK ? selected[0] : null;
            return result;
        }

        public DmsDialogResult SelectDocuments(string title, string filter, string folderOdmaid, bool allowLocalSelection, bool allowDSSwitch, ref bool readOnlySelected, out List<string> selectedDocumentsOdmaids)
        {
            selectedDocumentsOdmaids = new List<string>();
            if (!m_provider.IsLoggedIn) return DmsDialogResult.NotConnected;
            List<string> selection = TakeSelection();
            if (selection == null || selection.Count == 0) return DmsDialogResult.Cancel;
            foreach (string odmaid in selection) if (m_provider.Data.DocFile(odmaid) != null) selectedDocumentsOdmaids.Add(odmaid);
            return selectedDocumentsOdmaids.Count > 0 ? DmsDialogResult.OK : DmsDialogResult.Failed;
        }

        public DmsDialogResult SelectFolder(string title, bool canCreateNew, bool allowLocalSelection, ref string folderOdmaid)
        {
            return SelectFolder(title, canCreateNew, allowLocalSelection, ref folderOdmaid, false);
        }

        public DmsDialogResult SelectFolder(string title, bool canCreateNew, bool allowLocalSelection, ref string folderOdmaid, bool allowDatasourceSwitch)
        {
            if (!m_provider.IsLoggedIn) return DmsDialogResult.NotConnected;
            List<string> selection = TakeSelection();
            string chosen = selection != null && selection.Count > 0 ? selection[0] : folderOdmaid;
            if (string.IsNullOrEmpty(chosen)) return DmsDialogResult.Cancel;
            if (m_provider.Data.FolderDir(chosen) == null) return DmsDialogResult.Failed;
            folderOdmaid = chosen;
            return DmsDialogResult.OK;
        }

        public DmsDialogResult SaveAsDocument(string title, string existingDocumenOdmaid, List<SaveFormat> formats, SaveFormat defaultFormat, string defaultName, Folder defaultFolder, out string newDocumentodmaid, bool bHideSaveInApp, bool bIgnoreReferences, bool bNoWizard, bool allowDSSwitch, bool allowComments, IFormatSelectionForm formatSelectionForm)
        {
            newDocumentodmaid = null;
            if (!m_provider.IsLoggedIn) return DmsDialogResult.NotConnected;
            if (Folder.IsNullOrNotDms(defaultFolder) || string.IsNullOrEmpty(defaultName)) return DmsDialogResult.Cancel;
            string name = defaultName;
            if (defaultFormat != null && !string.IsNullOrEmpty(defaultFormat.Extension) && !name.EndsWith(defaultFormat.Extension, StringComparison.OrdinalIgnoreCase)) name += defaultFormat.Extension;
            if (!string.IsNullOrEmpty(existingDocumenOdmaid)) newDocumentodmaid = m_provider.Document.SaveAs(existingDocumenOdmaid, defaultFolder.OdmaId, name);
            else
            {
                string fileName = name;
                newDocumentodmaid = m_provider.Document.Create(defaultFolder, name, ref fileName, "");
            }
            return newDocumentodmaid != null ? DmsDialogResult.OK : DmsDialogResult.Failed;
        }

        public DmsDialogResult DocumentProperties(string documenOdmaid)
        {
            return m_provider.Data.DocFile(documenOdmaid) != null ? DmsDialogResult.OK : DmsDialogResult.Failed;
        }

        public DmsDialogResult ImportDocument(string title, string localPath, Folder defaultFolder, out string documentodmaid, bool noWizard, bool allowDSSwitch, bool allowComments)
        {
            documentodmaid = null;
            if (!m_provider.IsLoggedIn) return DmsDialogResult.NotConnected;
            if (Folder.IsNullOrNotDms(defaultFolder) || !File.Exists(localPath)) return DmsDialogResult.Cancel;
            string fileName = Path.GetFileName(localPath);
            documentodmaid = m_provider.Document.Create(defaultFolder, fileName, ref fileName, "");
            if (documentodmaid == null) return DmsDialogResult.Failed;
            File.Copy(localPath, fileName, true);
            m_provider.Document.Close(documentodmaid, CloseDocumentMode.ForceLeaveCopy);
            return DmsDialogResult.OK;
        }

        public DmsDialogResult SelectDocumentsToReload(string title, List<string> allDocuments, List<string> documentsSelectedToReload, out int sleepPeriod)
        {
            sleepPeriod = 0;
            documentsSelectedToReload.AddRange(allDocuments);
            return DmsDialogResult.OK;
        }

        public DmsDialogResult ImportFolder(string folderOdmaid, string localDirectoryPath)
        {
            string dir = m_provider.Data.FolderDir(folderOdmaid);
            if (dir == null || !Directory.Exists(localDirectoryPath)) return DmsDialogResult.Failed;
            string created = m_provider.Folder.Create(folderOdmaid, Path.GetFileName(localDirectoryPath.TrimEnd(Path.DirectorySeparatorChar)));
            Folder target = new Folder(created, m_provider);
            foreach (string file in Directory.GetFiles(localDirectoryPath))
            {
                string odmaid;
                if (ImportDocument(null, file, target, out odmaid, true, false, false) != DmsDialogResult.OK) return DmsDialogResult.Failed;
            }
            foreach (string sub in Directory.GetDirectories(localDirectoryPath))
                if (ImportFolder(created, sub) != DmsDialogResult.OK) return DmsDialogResult.Failed;
            return DmsDialogResult.OK;
        }

        public CloseDialogResult CloseDialog(string title, List<string> documents, bool leaveCopy)
        {
            return CloseDialogResult.Checkin;
        }

        public DmsDialogResult CommentDialog(string title, out string comment)
        {
            comment = "";
            return DmsDialogResult.OK;
        }

        public DmsDialogResult AboutDialog(string productName, string productVersion, string productVersionComment, string copyRight, string portionCopyRight)
        {
            return DmsDialogResult.OK;
        }

        public bool DisplayHelpTopic(string helpTopicToDisplay)
        {
            return false;
        }
    }
}
