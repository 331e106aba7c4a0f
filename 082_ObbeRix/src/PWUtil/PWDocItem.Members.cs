using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;

namespace PWUtil
{
    /// <summary>
    /// The repository-document members whose bodies were native (DMS client API calls), written against its functions.
    /// </summary>
    internal partial class PWDocItem
    {
        private const int DOC_NAME = 20, DOC_FILENAME = 21, DOC_PROJECTID = 29;

        /// <summary>The document's data buffer (IntPtr.Zero when it is not in the data source any more).</summary>
        private IntPtr SelectBuffer()
        {
            Guid guid = (Guid)m_docGuid;
            IntPtr buffer = PWUtil_Globals.aaApi_GUIDSelectDocumentDataBuffer(ref guid);
            if (IntPtr.Zero != buffer && 0 == PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer))
            {
                PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
                return IntPtr.Zero;
            }
            return buffer;
        }

        private unsafe string StringProperty(int propertyId)
        {
            IntPtr buffer = SelectBuffer();
            if (IntPtr.Zero == buffer)
                return null;
            string value = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, propertyId, 0));
            PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
            return value;
        }

        public string ID
        {
            get { return ((Guid)m_docGuid).ToString().ToUpper(); }
        }

        public int FolderID
        {
            get
            {
                IntPtr buffer = SelectBuffer();
                if (IntPtr.Zero == buffer)
                    return 0;
                int folderId = PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, DOC_PROJECTID, 0);
                PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
                return folderId;
            }
        }

        public string Name
        {
            get { return StringProperty(DOC_NAME); }
        }

        /// <summary>The document's path in the data source: its folders' names and its file name, '\'-separated.</summary>
        public unsafe string NamePath
        {
            get
            {
                string name = StringProperty(DOC_FILENAME);
                char* folderPath = stackalloc char[1024];
                if (null == name || !PWUtil_Globals.aaApi_GetProjectNamePath2(FolderID, false, '\\', folderPath, 1024))
                    return null;
                return new string(folderPath) + "\\" + name;
            }
        }

        /// <summary>The documents this one references; the data source holds no reference sets, so none.</summary>
        public ArrayList ReferencedRepositoryDocs
        {
            get { return new ArrayList(); }
        }

        /// <summary>The document's relations (references) as XML; the data source holds none.</summary>
        public string RelationsXml
        {
            get { return ""; }
        }

        /// <summary>Sets the document's relations from XML; the data source holds no reference sets.</summary>
        public void UpdateRelations(string relationsXml, SortedDictionary<string, string> idMap)
        {
        }

        /// <summary>The DMS client's document commands (its menu) belong to the client, which is not here: nothing to add.</summary>
        public void ExtendMenu(ContextMenuStrip in_menu)
        {
        }

        /// <summary>State icons come from the DMS client's image lists, which are not here.</summary>
        public System.Drawing.Image GetObjStateIcon(string in_iconType)
        {
            return null;
        }

        /// <summary>Document icons come from the DMS client's image lists, which are not here.</summary>
        public System.Drawing.Image GetObjIcon(string in_iconType)
        {
            return null;
        }

        /// <summary>Runs a DMS client document command on the document; the client is not here.</summary>
        private void ExecuteDocumentCommandDirect(int commandID)
        {
        }
    }
}
