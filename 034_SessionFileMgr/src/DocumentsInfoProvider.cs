/*
 * Builds one ISFMDocInfo for each requested GUID from the DMS client's document properties, and
 * answers reference queries with an empty set. For each GUID, GetDocumentInfo selects the document
 * first, then reads its properties with calls that take no GUID. The DMS status, the out-to-me and
 * final-status flags and whether a local copy exists combine into one DocumentStates value. Other
 * values go into the Properties table, which getProperty reads by key.
 */
using System;
using System.Collections;
using System.IO;
using System.Runtime.InteropServices;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Gives the state and the properties of the session's documents as the DMS holds them.
    /// </summary>
    [ComVisible(false)]
    public class DocumentsInfoProvider : IDocumentsInfoProvider
    {
        public void GetDocumentInfo(Guid[] documentGuids, out ISFMDocInfo[] docInfos)
        {
            // The result has one slot per input GUID, in the same order, and a GUID whose
            // selection fails leaves its slot null.
            docInfos = new ISFMDocInfo[documentGuids.Length];
            for (int i = 0; i < documentGuids.Length; ++i)
            {
                Guid documentGuid = documentGuids[i];
                // The property calls below pass only index 0 and no GUID, so they read whatever
                // this call selected; any result other than 1 skips the document.
                if (NativeMethods.GUIDSelectDocument(ref documentGuid) != 1)
                    continue;

                DocumentInfo info = new DocumentInfo(documentGuid);
                info.DocumentName = StringProperty(aaApi.DOC_PROP.NAME);
                info.DocumentFileName = StringProperty(aaApi.DOC_PROP.FILENAME);
                info.DocumentMimeType = StringProperty(aaApi.DOC_PROP.MIMETYPE);
                info.Properties["DOC_PROP_DESC"] = StringProperty(aaApi.DOC_PROP.DESC);
                info.Properties["DOC_PROP_UPDATE_TIME"] = StringProperty(aaApi.DOC_PROP.UPDATE_TIME);
                string status = StringProperty(aaApi.DOC_PROP.DMSSTATUS);
                bool outToMe = NativeMethods.GetDocumentNumericProperty((int)aaApi.DOC_PROP.IS_OUT_TO_ME, 0) != 0;
                bool finalStatus = NativeMethods.GetDocumentNumericProperty((int)aaApi.DOC_PROP.HAS_FINAL_STATUS, 0) != 0;

                string localFile = aaApi.GetDocumentLocalFileName(documentGuid);
                bool hasLocalCopy = localFile != null && File.Exists(localFile);
                // Without an existing local file, the working directory is used instead.
                info.Properties["CHKLOC_PROP_DIRECTORY"] = hasLocalCopy ? Path.GetDirectoryName(localFile) : aaApi.GetWorkingDirectory();

                string location = aaApi.GetPath(documentGuid, false);
                info.Properties["MONIKER"] = location;
                // Trailing separators are trimmed so the last segment is the name, as
                // "dms/ProjA/Folder1/" gives "Folder1".
                info.Properties["DOC_PROP_PROJ_NAME"] = location == null ? null : Path.GetFileName(location.TrimEnd('/', '\\'));

                DocumentStates state = DocumentStates.Undefined;
                // The ?: binds looser than |, so a document out to me is only CheckedOut, and one
                // out to another user also gets CopiedOut when a local copy exists; any other
                // status with a local copy is CopiedOut, and without one it stays Undefined.
                if (status == "CO")
                    state = outToMe ? DocumentStates.CheckedOut : DocumentStates.CheckedOutByOther | (hasLocalCopy ? DocumentStates.CopiedOut : 0);
                else if (status == "EX")
                    state = DocumentStates.Exported;
                else if (hasLocalCopy)
                    state = DocumentStates.CopiedOut;
                // FinalStatus is added to whatever state was chosen, Undefined included.
                if (finalStatus)
                    state |= DocumentStates.FinalStatus;
                info.DocumentState = state;

                docInfos[i] = info;
            }
        }

        public void GetDocumentReferences(Guid documentGuid, out ISFMRefInfo[] refInfos)
        {
            // the DMS keeps no reference sets of these documents
            refInfos = new ISFMRefInfo[0];
        }

        private static string StringProperty(aaApi.DOC_PROP property)
        {
            IntPtr value = NativeMethods.GetDocumentStringProperty(property, 0);
            // Null when the client gives no pointer, otherwise the pointer is read as a
            // null-terminated UTF-16 string.
            return value == IntPtr.Zero ? null : Marshal.PtrToStringUni(value);
        }
    }

    /// <summary>
    /// The state and the properties of one document.
    /// </summary>
    [ComVisible(false)]
    public class DocumentInfo : ISFMDocInfo
    {
        private Guid m_guid;
        internal Hashtable Properties = new Hashtable();

        public DocumentInfo(Guid documentGuid)
        {
            m_guid = documentGuid;
        }

        public Guid DocumentGuid
        {
            get { return m_guid; }
        }

        public string DocumentName { get; internal set; }

        public string DocumentFileName { get; internal set; }

        public string DocumentMimeType { get; internal set; }

        public DocumentStates DocumentState { get; internal set; }

        public object getProperty(string sName)
        {
            // The Hashtable indexer gives null for an unknown key rather than throwing.
            return Properties[sName];
        }
    }
}
