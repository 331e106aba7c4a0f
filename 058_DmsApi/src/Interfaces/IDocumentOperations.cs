using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    // IDocumentOperations contains all methods that manipulate the state of a document.
    public interface IDocumentOperations
    {
        // Open opens the document. See the Connection.OpenDocumentMode enumeration for possible values. ReadOnly will be true if the document was opened in ReadOnly mode.
        bool Open(string documentOdmaid, OpenDocumentMode mode, out string documentPath, out bool readOnly);
        
        // Close closes the document. See the Connection.CloseDocumentMode values for the behaviour of various modes.
        bool Close(string documentOdmaid, CloseDocumentMode mode);

        // Create creates a new document in the archive. The folder has to exist already.
        // newfilename will take the filename actually used to create the document.
        string Create(Folder folder, string name, ref string newfilename, string description);

        // Locks the document so that only this client can make changes. The document has to be either checked out or should have been opened in ReadWriteMode before.
        bool Lock(string documenOdmaid);

        // UnLock releases an editing lock on the document which has been taken earlier with Lock. If silent is True, this method will remove any lock-dialogs and leave the document read-only.
        bool UnLock(string documenOdmaid, bool silent = true);

        // Free selects a document as checked-in, so that Open will not update the local copy. If an older version had been selected before, LocalCopy will still deliver this version.
        bool Free(string documenOdmaid);

        // UpdateLocalCopy retrieves the latest version of a document.
        // See the Connection.UpdateDocumentFlags enumeration for possible Values.
        bool UpdateLocalCopy(string documenOdmaid, UpdateDocumentFlags flags, out string path);

        // UpdateLocalCopy retrieves the latest versions for all given documents. This is a performance optimization to avoid calling UpdateLocalCopy for each single document.
        bool UpdateLocalCopy(List<string> documenOdmaids);

        // UpdateServerCopy stores the local document into the archive as a new version.
        bool UpdateServerCopy(string documenOdmaid);

        // Purge removes all historic versions of a document and only leaves the persistent document moniker intact.
        bool Purge(string documenOdmaid);

        // Delete removes the document from the given archive. The document moniker is deleted as well.
        bool Delete(string documenOdmaid);

        // SaveAs creates a copy of the document under the same or a different name and in the same or a different folder. The document content is copied including all versions and the whole audit trail. The returning copied document is checked-out to the current user.
        string SaveAs(string documenOdmaid, string folderOdmaid, string newName);

        // AddAuditRecord Adds a new entry the document's audit trail.
        bool AddAuditRecord(string documenOdmaid, string auditRecord);

        // OpenInApplication opens a document in-process via the extension-to-application mapping.
        bool OpenInApplication(string documenOdmaid, bool readOnly);

        // OpenInApplication opens a document in an appropriate application. The application will be selected by the extension-to-application mapping at the DMS.
        bool OpenInApplication(string documenOdmaid);

        // SaveLocally saves the Document additionally to a normal directory location.
        bool SaveLocally(string documenOdmaid);

        // IncrementDocLockCounter increments the doc-lock counter of a compound document. This is used at the time a compound document is opened by the user and some referenced documents under the same root are opened as well.
        bool IncrementDocLockCounter(string documenOdmaid);

        // ShowInBrowser opens the external webbrowser at the matching location of the document in the scope of the current login.
        bool ShowInBrowser(string documenOdmaid);

        // IsUsedByPartner determines how the document is used in the context of another document.
        // See the Connection.DocumentUsageType enumeration for possible values.
        DocumentUsageType IsUsedByPartner(string documentOdmaid);

        // CreateVersion checks-in the document with the "version" attribute.
        // Returns the MONIKER of the created document version.
        string CreateVersion(string documentOdmaid, string versionName);
    }

}
