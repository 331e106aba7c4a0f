/*
 * Represents one repository document by a native datasource handle and a boxed document GUID. It
 * is built either from a KNDocument's string ID against the active datasource, or from a native
 * handle and a GUID pointer. FolderPath derives the folder part of the inherited NamePath.
 * ExecuteDocumentCommand runs a command while the designer pane's button synchronization is
 * locked, and restores that state afterwards.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using WelriLia;

namespace PWUtil
{
    internal partial class PWDocItem : DranoTo.RepositoryDoc
    {
        /// <summary>
        /// m_attrID starts at -1. Both factory methods go through this constructor.
        /// </summary>
        private unsafe PWDocItem( void* hDatasource, System.ValueType pDocGuid )
        {
            m_hDatasource = hDatasource;
            m_attrID = -1;
            m_docGuid = pDocGuid;
        }

        private PWDocItem()
        {
        }

        public string FolderPath
        {
            get
            {
                string fullPath = this.NamePath;
                if (String.IsNullOrEmpty( fullPath ))
                    return fullPath;

                int ifileName;
                char SeparatorChar = '\\';
                int iLastDir = fullPath.LastIndexOf( SeparatorChar );
                // For "Proj\Sub\a.dgn" the last separator is at index 8, so the result is
                // "Proj\Sub\" with its trailing separator. A path with no separator, or with one
                // only at index 0, yields "".
                if (0 < iLastDir)
                    ifileName = iLastDir + 1;
                else
                    ifileName = 0;

                string folderPath = fullPath.Substring( 0, ifileName );
                return (folderPath);
            }
        }


        #region Public factory methods

        public static unsafe PWDocItem fromKNDocument( DranoTo.KNDocument in_doc )
        {
            if (null == in_doc)
                return (null);

            // A null or empty ID yields null. A non-empty ID that is not in GUID format makes the
            // Guid constructor throw, and this method does not catch that.
            if (null != in_doc.ID && 0 < in_doc.ID.Length)
            {
                Guid newGuid = new Guid( in_doc.ID );
                // An all-zero GUID is treated as no document, and no item is created for it.
                if (Guid.Empty == newGuid)
                    return (null);

                System.ValueType docGuid = newGuid;
                return (new PWDocItem( Module1.aaApi_GetActiveDatasource(), docGuid ));
            }

            return (null);
        }

        #endregion Public factory methods

        unsafe public static PWDocItem fromIDs( void* hDatasource, _GUID* docGuid )
        {
            // Module1.BoxGuid turns the native GUID into the boxed System.ValueType that GuidID
            // later returns.
            System.ValueType v_docGuid = Module1.BoxGuid( docGuid );
            return (new PWDocItem( hDatasource, v_docGuid ));
        }

        #region Public properties

        public System.ValueType GuidID
        {
            get { return m_docGuid; }
        }

        public unsafe void* Datasource
        {
            get { return m_hDatasource; }
        }

        #endregion Public properties

        #region Public document Command methods

        // Execute the given command on the active document
        public void ExecuteDocumentCommand( int commandID )
        {
            // We must tell the designer pane NOT to synchronize its buttons
            // because this document command may change many states and the
            // connect panel's button synchronization will actually supress this
            // command's execution.
            ObbeRix.DesignerPane designerPane = Module1.GetDesignPaneObject();

            // btnSyncState stays null when no designer pane exists, and in that case nothing is
            // locked or restored.
            object btnSyncState = null;
            if (null != designerPane)
                btnSyncState = designerPane.LockBtnSyncState();
            // The finally block restores the saved sync state even if the command throws, so the
            // pane's buttons are never left locked.
            try
            {
                ExecuteDocumentCommandDirect( commandID );
            }
            finally
            {
                // Reinstate the designer pane's button synchronization state (in case we had to supress it)
                if (null != designerPane)
                    designerPane.RestoreBtnSyncState( btnSyncState );
            }
        }

        #endregion Public document Command methods

        #region Member variables
        unsafe void* m_hDatasource;
        int m_attrID;
        System.ValueType m_docGuid;

        #endregion Member variables
    }
}
