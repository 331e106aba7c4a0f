using System.Collections.Generic;

namespace CivilDataShortcut
{
    public interface DmsInterface
    {
        // Import and copy-in document to DMS.
        // Returns empty string if unsuccessful.
        string ImportDocument(string localPath, bool leaveOut);
        string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName);
        string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName, bool forceSilent);

        // Returns file path of the document with the given odmaid.
        string GetFilePathByOdmaid(string odmaid);

        // Register master-slave relation between documents , registers either relational or comp child ref
        bool RegisterDataShortcutReference(string masterOdmaid, IList<DataShortcutRefInfo> referneces);

        // Copy-out document from DMS.
        // Returns false if unsuccessful.
        bool CopyOutDocument(string documentOdmaid, string localPath);
        // Returns full path for downloaded document.
        // Returns empty string if unsuccessful.
        string CopyOutDocument(string documentOdmaid);

        // Returns odmaid by file name.
        string GetOdmaidByFilename(string filename);

        string GetDmsLocationByFolderPath(string filename, out string actualPath);

        // Returns the DMS moniker of the folder / the document with the given odmaid, empty if there is none.
        string GetFolderMoniker(string odmaid);
        string GetFileMoniker(string odmaid);

        // Returns odmaid by relational reference element.
        string GetOdmaidByReferenceId(string masterOdmaid, ulong refelmId);

        // Unlocks a document by odmaid
        bool UnlockDocument(string odmaId);

        // Unlocks a document by odmaid, no messages
        bool UnlockDocumentSilent(string odmaId);

        // Associates project with document in DMS
        bool RegisterProjectAssotiation(string projectOdmaId, string documentOdmaId);

        // Registers satellite reference for document
        bool RegisterSatellite(string masterOdmaId, string satelliteOdmaId);

        // Checks if dms context is available
        bool IsDmsEnabled();

        // Checks if user is logged in dms
        bool IsLoggedIn();

        void WriteLog(string message);

        void WriteError(string message);

        void SetCacheEnabled(bool bOdmaidCacheEnabled);

        // Ask user to select and open documents. 
        // Returns list of odmaids of the documents.
        List<string> SelectAndOpenDocuments(string title, string filter);

    }

    public interface DmsInterface2 : DmsInterface
    {
        bool SetCacheEnabled(bool bOdmaidCacheEnabled, bool refInfoCacheEnabled);
    }
}
