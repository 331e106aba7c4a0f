/*
 * Implements DmsInterface for the data-shortcut library on top of the ODMA client library
 * idodmacl.dll. It imports and locks documents, finds ODMA ids from local paths or folder names,
 * reads paths and monikers, attaches references and writes to the client's log. Each public method
 * calls the client through NativeMethods and turns the status into a string or a bool. A failed
 * string lookup gives an empty string, except GetOdmaidByReferenceId, which gives null. Masters
 * opened for reference lookups are kept only while SetCacheEnabled(true) holds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace CivilDataShortcut
{
    /// <summary>
    /// The DMS services that the Civil plug-in hands to the data-shortcut library (WDManager.Dms; written from their
    /// callers, the module's native side was not kept): documents, folders and references through the DMS client's
    /// ODMA library, as the ODMA plug-in (ODMAManagedArx) uses it.
    /// </summary>
    internal class DmsServices : DmsInterface
    {
        /// <summary>
        /// These values are handed to the client as they stand. ODM_SILENT is both the flags of
        /// NewDocument and the silent mode of documentOpen.
        /// </summary>
        private const int ODM_SILENT = 16;
        private const int ODM_DMS_DEFINED = 5;
        private const int ODM_PW_MONIKER = 0x12;
        private const int REFERENCETYPE_Attachment = 0;
        private const int REFERENCETYPE_Datalink = 5;
        private const int DOCUMENTOPEN_ReadOnly = 1;
        private const string PwMonikerRequest = "ODM_PW_MONIKER";
        // the element and model ids under which a document refers to its project (those of the project editor)
        private const ulong Project_RefElmID = long.MaxValue;
        private const int Project_ModelID = int.MaxValue - 1;

        /// <summary>
        /// GetOdmaidByReferenceId turns this counter into document handles. Because it is static,
        /// handles stay distinct across instances, and the pre-increment makes the first one
        /// 0x7F000001.
        /// </summary>
        private static int s_lastHandle = 0x7F000000;
        /// <summary>
        /// Maps a master's ODMA id to the handle it was opened under; it is filled only while the
        /// cache is enabled.
        /// </summary>
        private readonly Dictionary<string, IntPtr> m_handles = new Dictionary<string, IntPtr>();
        private bool m_bCacheEnabled;

        // the client's functions, for the export services too
        internal static class NativeMethods
        {
            /// <summary>
            /// Most calls are read as success on a zero result, and the bool ones on true.
            /// odmaFindDocumentInFolder is the exception: its nonzero result counts as found.
            /// Buffers are StringBuilders whose capacity is passed as their size.
            /// </summary>
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaSelectFolderW")]
            public static extern uint odmaSelectFolder(StringBuilder folderOdmaId, ref uint dwFlags);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_NewDocumentW")]
            public static extern int NewDocument(StringBuilder docOdmaID, uint flags, string format, string location);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentLockW")]
            public static extern int odmaDocumentLock(string docOdmaID, int flags);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentCloseW")]
            public static extern uint odmaDocumentClose(string documentOdmaId, bool silent);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_getDocumentPathByOdmaId")]
            public static extern uint getDocumentPathByOdmaId(string odmaId, StringBuilder path, int bufferSize);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentUpdateLocalCopy")]
            public static extern int DocumentUpdateLocalCopy(string documentOdmaId, StringBuilder fileName, bool updateReferences);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetOdmaIdByLocalPath")]
            public static extern bool GetOdmaIdByLocalPath(string path, StringBuilder odmaId);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaFindDocumentInFolderW")]
            public static extern uint odmaFindDocumentInFolder(int lFolderId, string documentFileName, StringBuilder documentOdmaId);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaGetFolderODMAIDW")]
            public static extern bool odmaGetFolderODMAID(int lFolderId, StringBuilder folderODMAID, int lBufferSize);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaFolderGetInfoW")]
            public static extern int odmaFolderGetInfo(string folderOdmaId, int propertyType, StringBuilder propertyValue, int bufferSize);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentGetInfoW")]
            public static extern int odmaDocumentGetInfo(string docOdmaID, int propertyType, StringBuilder propertyValue, int bufferSize);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentReferenceAttachW")]
            public static extern uint odmaDocumentReferenceAttach(string masterOdmaID, string referenceOdmaID, ulong ui64RefElemId, int attachmentType, int masterModelId, int modelId);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentOpenW")]
            public static extern int documentOpen(string documentID, StringBuilder path, int bufferSize, int silentMode, ref int openMode, int docType);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_currentDocumentSetIDW")]
            public static extern void currentDocumentSetID(IntPtr docID, string documentPath);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceGetODMAIDW")]
            public static extern uint documentReferenceGetODMAID(IntPtr docID, ulong ui64RefElemId, string referencePath, StringBuilder referenceODMAID, int referenceODMAIDLength);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentSelectAndOpenW")]
            public static extern uint documentSelectAndOpen(StringBuilder path, int bufferSize, ref int pOpenMode, int docType, string dialogTitle, string sFilter);
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetDmsEnabled")]
            public static extern bool GetDmsEnabled();
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_isLoggedIn")]
            public static extern bool isLoggedIn();
            [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_writeLogMessageW")]
            public static extern uint writeLogMessage(int messageType, string message);
        }

        /// <summary>
        /// Reads a folder id from the name of the file's parent folder, ignoring case. For example,
        /// C:\w\dms12\a.dwg or C:\w\d12\a.dwg gives 12. Any other name, or no parent, gives 0, and
        /// callers treat 0 as "not a DMS folder".
        /// </summary>
        private static int FolderIdOfPath(string path)
        {
            string folder = Path.GetFileName(Path.GetDirectoryName(path) ?? "").ToLowerInvariant();
            int id;
            // The dms test must come first, because such names also start with d and "ms12" would
            // not parse.
            if (folder.StartsWith("dms") && int.TryParse(folder.Substring(3), out id)) return id;
            if (folder.StartsWith("d") && int.TryParse(folder.Substring(1), out id)) return id;
            return 0;
        }

        private static int FolderIdOfOdmaId(string folderOdmaId)
        {
            int id;
            // Takes the text after the last backslash, or the whole string if there is none, and
            // strips leading F characters. So an id ending in \F77 gives 77. Unparsable text,
            // including the empty string from a null folder, gives 0.
            string tail = folderOdmaId.Substring(folderOdmaId.LastIndexOf('\\') + 1).TrimStart('F');
            return int.TryParse(tail, out id) ? id : 0;
        }

        public string ImportDocument(string localPath, bool leaveOut)
        {
            StringBuilder odmaId = new StringBuilder(255);
            // A nonzero result from the silent creation gives an empty id.
            if (NativeMethods.NewDocument(odmaId, ODM_SILENT, null, localPath) != 0)
                return "";
            // With leaveOut the new document is locked, and a failed lock also returns an empty
            // string.
            if (leaveOut && NativeMethods.odmaDocumentLock(odmaId.ToString(), 0) != 0)
                return "";
            return odmaId.ToString();
        }

        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName)
        {
            return ImportDocument(dmsFolder, localPath, leaveOut, bCopy, bIncludeExtIntoName, true);
        }

        // A file outside the folder's working copy (as the client gives it) is copied there first, as the client imports
        // it into that folder.
        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName, bool forceSilent)
        {
            // With folder id 0, the file is imported from where it lies, without a working-folder
            // query or a copy.
            int folderId = FolderIdOfOdmaId(dmsFolder ?? "");
            // The buffer goes in holding the property name ODM_PW_FULLPATH, with ODM_DMS_DEFINED
            // as the type. On a zero result, its content is read as the folder's working path.
            StringBuilder workingFolder = new StringBuilder("ODM_PW_FULLPATH", 1024);
            if (folderId != 0 && NativeMethods.odmaFolderGetInfo(dmsFolder, ODM_DMS_DEFINED, workingFolder, workingFolder.Capacity) != 0)
                return "";
            // Full directory paths are compared ignoring case, so a file already in the working
            // folder is imported without a copy.
            if (folderId != 0 && !string.Equals(Path.GetFullPath(Path.GetDirectoryName(localPath)), Path.GetFullPath(workingFolder.ToString()), StringComparison.OrdinalIgnoreCase))
            {
                string target = Path.Combine(workingFolder.ToString(), Path.GetFileName(localPath));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(localPath, target, true);
                // Without bCopy the copy becomes a move. The data-shortcut import passes bCopy
                // true, so its sources stay.
                if (!bCopy)
                    File.Delete(localPath);
                localPath = target;
            }
            return ImportDocument(localPath, leaveOut);
        }

        public string GetFilePathByOdmaid(string odmaid)
        {
            StringBuilder path = new StringBuilder(1024);
            return NativeMethods.getDocumentPathByOdmaId(odmaid, path, path.Capacity) == 0 ? path.ToString() : "";
        }

        public bool RegisterDataShortcutReference(string masterOdmaid, IList<DataShortcutRefInfo> referneces)
        {
            // Every reference is attached even after one fails. The result is true only if all
            // succeeded, and it is true for an empty list.
            bool bAll = true;
            foreach (DataShortcutRefInfo r in referneces)
                bAll &= NativeMethods.odmaDocumentReferenceAttach(masterOdmaid, r.ReferenceODMAID, r.RefElmID, REFERENCETYPE_Attachment, r.MasterModelID, r.ModelID) == 0;
            return bAll;
        }

        public bool CopyOutDocument(string documentOdmaid, string localPath)
        {
            // The local copy is refreshed first. If localPath is given and names another file, the
            // refreshed copy overwrites it.
            string path = CopyOutDocument(documentOdmaid);
            if (path.Length == 0)
                return false;
            if (!string.IsNullOrEmpty(localPath) && !string.Equals(Path.GetFullPath(localPath), Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase))
                File.Copy(path, localPath, true);
            return true;
        }

        public string CopyOutDocument(string documentOdmaid)
        {
            StringBuilder path = new StringBuilder(1024);
            return NativeMethods.DocumentUpdateLocalCopy(documentOdmaid, path, true) == 0 ? path.ToString() : "";
        }

        public string GetOdmaidByFilename(string filename)
        {
            StringBuilder odmaId = new StringBuilder(255);
            // First tries the client's lookup by local path. Failing that, it searches by file
            // name in the folder whose id comes from the parent folder's name.
            if (NativeMethods.GetOdmaIdByLocalPath(filename, odmaId))
                return odmaId.ToString();
            int folderId = FolderIdOfPath(filename);
            if (folderId != 0 && NativeMethods.odmaFindDocumentInFolder(folderId, filename, odmaId) != 0)
                return odmaId.ToString();
            return "";
        }

        public string GetDmsLocationByFolderPath(string filename, out string actualPath)
        {
            // actualPath is always the given path. Only the parent folder's name counts, so
            // callers pass a made-up file name inside the folder they ask about.
            actualPath = filename;
            StringBuilder folderOdmaId = new StringBuilder(255);
            int folderId = FolderIdOfPath(filename);
            return folderId != 0 && NativeMethods.odmaGetFolderODMAID(folderId, folderOdmaId, 255) ? folderOdmaId.ToString() : "";
        }

        public string GetFolderMoniker(string odmaid)
        {
            StringBuilder moniker = new StringBuilder(1024);
            return NativeMethods.odmaFolderGetInfo(odmaid, ODM_PW_MONIKER, moniker, moniker.Capacity) == 0 ? moniker.ToString() : "";
        }

        public string GetFileMoniker(string odmaid)
        {
            // Unlike GetFolderMoniker, this buffer goes in holding the request name
            // ODM_PW_MONIKER.
            StringBuilder moniker = new StringBuilder(PwMonikerRequest, 1024);
            return NativeMethods.odmaDocumentGetInfo(odmaid, ODM_PW_MONIKER, moniker, moniker.Capacity) == 0 ? moniker.ToString() : "";
        }

        // The client answers reference questions on an opened document: the master is opened read-only once.
        public string GetOdmaidByReferenceId(string masterOdmaid, ulong refelmId)
        {
            IntPtr handle;
            // Without the cache, every call opens the master again and takes a new handle.
            if (!m_handles.TryGetValue(masterOdmaid, out handle))
            {
                StringBuilder path = new StringBuilder(1024);
                int mode = DOCUMENTOPEN_ReadOnly;
                if (NativeMethods.documentOpen(masterOdmaid, path, path.Capacity, ODM_SILENT, ref mode, 0) != 0)
                    return null;
                // The handle is a counter value, not a native pointer. currentDocumentSetID binds
                // it to the opened copy's path, and it then serves as the document id of the
                // reference lookup.
                handle = new IntPtr(++s_lastHandle);
                NativeMethods.currentDocumentSetID(handle, path.ToString());
                if (m_bCacheEnabled)
                    m_handles[masterOdmaid] = handle;
            }
            StringBuilder odmaId = new StringBuilder(255);
            return NativeMethods.documentReferenceGetODMAID(handle, refelmId, "", odmaId, 255) == 0 ? odmaId.ToString() : null;
        }

        public bool UnlockDocument(string odmaId)
        {
            // Both unlock methods close the document through the client, differing only in the
            // silent flag.
            return NativeMethods.odmaDocumentClose(odmaId, false) == 0;
        }

        public bool UnlockDocumentSilent(string odmaId)
        {
            return NativeMethods.odmaDocumentClose(odmaId, true) == 0;
        }

        public bool RegisterProjectAssotiation(string projectOdmaId, string documentOdmaId)
        {
            // Here the document is the master and the project is the reference: a data link under
            // the project's element and model ids, with master model 0.
            return NativeMethods.odmaDocumentReferenceAttach(documentOdmaId, projectOdmaId, Project_RefElmID, REFERENCETYPE_Datalink, 0, Project_ModelID) == 0;
        }

        // a satellite is a data link of its master, under an element id of its own document id
        public bool RegisterSatellite(string masterOdmaId, string satelliteOdmaId)
        {
            ulong id;
            // For a satellite id ending in \42, the element id is Project_RefElmID - 43, just
            // below the project's. A non-numeric tail gives false and attaches nothing.
            if (!ulong.TryParse(satelliteOdmaId.Substring(satelliteOdmaId.LastIndexOf('\\') + 1), out id))
                return false;
            return NativeMethods.odmaDocumentReferenceAttach(masterOdmaId, satelliteOdmaId, Project_RefElmID - 1 - id, REFERENCETYPE_Datalink, 0, 0) == 0;
        }

        public bool IsDmsEnabled()
        {
            return NativeMethods.GetDmsEnabled();
        }

        public bool IsLoggedIn()
        {
            return NativeMethods.isLoggedIn();
        }

        public void WriteLog(string message)
        {
            NativeMethods.writeLogMessage(-4 /* LOG_DEBUG */, message);
        }

        public void WriteError(string message)
        {
            NativeMethods.writeLogMessage(-1 /* LOG_ERROR */, message);
        }

        // with the cache on, the masters opened for reference questions stay open for the next ones
        public void SetCacheEnabled(bool bOdmaidCacheEnabled)
        {
            m_bCacheEnabled = bOdmaidCacheEnabled;
            // Turning the cache off forgets the stored handles, so later lookups open their
            // masters again.
            if (!bOdmaidCacheEnabled)
                m_handles.Clear();
        }

        // The client's selection dialog opens the chosen document; its ODMA id is that of the opened local copy.
        public List<string> SelectAndOpenDocuments(string title, string filter)
        {
            List<string> selected = new List<string>();
            StringBuilder path = new StringBuilder(1024);
            int mode = 0;
            // Returns at most one id. The list is empty when the dialog returns nonzero or the
            // opened path has no ODMA id.
            if (NativeMethods.documentSelectAndOpen(path, path.Capacity, ref mode, 0, title, filter) == 0)
            {
                StringBuilder odmaId = new StringBuilder(255);
                if (NativeMethods.GetOdmaIdByLocalPath(path.ToString(), odmaId))
                    selected.Add(odmaId.ToString());
            }
            return selected;
        }
    }
}
