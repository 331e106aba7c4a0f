using System;
using System.Runtime.InteropServices;


namespace ODMAManagedArx
{
    class odmaClient
    {
        #region DECLARES
        /// <summary>
        /// Max length of a path
        /// </summary>
        public const int MAX_PATH = 255;
        /// <summary>
        /// Run the operation in silent mode
        /// </summary>
        public const int ODM_SILENT = 0x0010;
        /// <summary>
        /// Max DocID length (-255)
        /// </summary>
        public const int ODM_DOCID_MAX = 255;

        #region PROPERTIES
        /// <summary>
        /// Author property (string type)
        /// </summary>
        public const int ODM_AUTHOR = 1;
        /// <summary>
        /// Document name property (string type)
        /// </summary>
        public const int ODM_NAME = 2;
        /// <summary>
        /// Document type property (string type)
        /// </summary>
        public const int ODM_TYPE = 3;
        /// <summary>
        /// Document title property (string type)
        /// </summary>
        public const int ODM_TITLETEXT = 4;
        /// <summary>
        /// Defined by DMS property (boolean type)
        /// </summary>
        public const int ODM_DMS_DEFINED = 5;
        /// <summary>
        /// Content format property (string type)
        /// </summary>
        public const int ODM_CONTENTFORMAT = 6;
        /// <summary>
        /// Alternate renderings property (string type)
        /// </summary>
        public const int ODM_ALTERNATE_RENDERINGS = 7;
        /// <summary>
        /// Checked out by property (string type)
        /// </summary>
        public const int ODM_CHECKEDOUTBY = 8;
        /// <summary>
        /// Check out comment property (string type)
        /// </summary>
        public const int ODM_CHECKOUTCOMMENT = 9;
        /// <summary>
        /// Check out date property (date type)
        /// </summary>
        public const int ODM_CHECKOUTDATE = 10;
        /// <summary>
        /// Created by property (string type)
        /// </summary>
        public const int ODM_CREATEDBY = 11;
        /// <summary>
        /// Create date property (date type)
        /// </summary>
        public const int ODM_CREATEDDATE = 12;
        /// <summary>
        /// Latest doc id property, not applicable to the unversioned DMSs (int type)
        /// </summary>
        public const int ODM_DOCID_LATEST = 13;
        /// <summary>
        /// Released doc id property, not applicable to the unversioned DMSs (int type)
        /// </summary>
        public const int ODM_DOCID_RELEASED = 14;
        /// <summary>
        /// Doc version property (int type)
        /// </summary>
        public const int ODM_DOCVERSION = 15;
        /// <summary>
        /// Latest doc version property, not applicable to the unversioned DMSs (int type)
        /// </summary>
        public const int ODM_DOCVERSION_LATEST = 16;
        /// <summary>
        /// Released doc version property, not applicable to the unversioned DMSs (int type)
        /// </summary>
        public const int ODM_DOCVERSION_RELEASED = 17;
        /// <summary>
        /// Document location property (string type)
        /// </summary>
        public const int ODM_LOCATION = 18;
        /// <summary>
        /// Document keywords property (string type)
        /// </summary>
        public const int ODM_KEYWORDS = 19;
        /// <summary>
        /// Last check in by property (string type)
        /// </summary>
        public const int ODM_LASTCHECKINBY = 20;
        /// <summary>
        /// Last check in date property (date type)
        /// </summary>
        public const int ODM_LASTCHECKINDATE = 21;
        /// <summary>
        /// Last modification date property (date type)
        /// </summary>
        public const int ODM_MODIFYDATE = 22;
        /// <summary>
        /// Latest modification date property, not applicable to the unversioned DMSs (date type)
        /// </summary>
        public const int ODM_MODIFYDATE_LATEST = 23;
        /// <summary>
        /// Released latest modification date property, not applicable to the unversioned DMSs (date type)
        /// </summary>
        public const int ODM_MODIFYDATE_RELEASED = 24;
        /// <summary>
        /// Document owner property (string type)
        /// </summary>
        public const int ODM_OWNER = 25;
        /// <summary>
        /// Document subject property (string type)
        /// </summary>
        public const int ODM_SUBJECT = 26;
        /// <summary>
        /// Title of the document (read only) (string type)
        /// </summary>
        public const int ODM_TITLETEXT_RO = 27;
        /// <summary>
        /// Last reserved document id
        /// </summary>
        public const int LAST_RESERVED_DOCUMENT_ID = 255;
        #endregion
        #endregion

        #region ENUMS
        /// <summary>
        /// Error codes
        /// </summary>
        public enum ErrorCodes
        {
            /// <summary>
            /// Cannot register application
            /// </summary>
            ODMACL_RegisterFailed = -200,
            /// <summary>
            /// Cannot open the document
            /// </summary>
            ODMACL_OpenFailed = -199,
            /// <summary>
            /// The document was not selected
            /// </summary>
            ODMACL_SelectFailed = -198,
            /// <summary>
            /// Unable to close the document
            /// </summary>
            ODMACL_CloseFailed = -197,
            /// <summary>
            /// ODMA linkage is not activated
            /// </summary>
            ODMACL_NotConnected = -196,
            /// <summary>
            /// Attribute setting failure
            /// </summary>
            ODMACL_ProperyModificationFailed = -195,
            /// <summary>
            /// Attribute reading failure
            /// </summary>
            ODMACL_AttributeRetrievalFailed = -194,
            /// <summary>
            /// Attribute update failure
            /// </summary>
            ODMACL_AttributeUpdateFailed = -193,
            /// <summary>
            /// Attaching an external file as a reference failed
            /// </summary>
            ODMACL_ReferenceAttachFailed = -192,
            /// <summary>
            /// Detaching an external file failed
            /// </summary>
            ODMACL_ReferenceDetachFailed = -191,
            /// <summary>
            /// Unable to get exclusive access to a document
            /// </summary>
            ODMACL_AccessDenied = -190,
            /// <summary>
            /// Already opened, no-reload option selected or unable to (re)open in requested mode
            /// </summary>
            ODMACL_AlreadyOpened = -189,
            /// <summary>
            /// Document is currently not opened and quiet mode is specified
            /// </summary>
            ODMACL_DocumentNotOpened = -188,
            /// <summary>
            /// DMSCL ran out of memory while holding a certain piece of required information
            /// </summary>
            ODMACL_NotEnoughMemory = -187,
            /// <summary>
            /// DMSCL had to do without data because corresponding data could not be found
            /// </summary>
            ODMACL_NotFound = -186,
            /// <summary>
            /// Indicates that a timeout occurred while waiting for the DMS Server to create a new document
            /// </summary>
            ODMACL_NotSelected = -185,
            #region RETURN_VALUES
            /// <summary>
            /// Wrong parameter
            /// </summary>
            ODMACL_BadParameter = -1,
            /// <summary>
            /// The function returned with an error. (The DMS did not respond)
            /// </summary>
            ODMACL_Fail = -2,
            /// <summary>
            /// The function succeeded
            /// </summary>
            ODMACL_Success = 0,
            /// <summary>
            /// The user cancelled the operation
            /// </summary>
            ODMACL_Cancel = 2,
            /// <summary>
            /// The caller should process the document in the application as opposed to sending the file to the user (while in a DMS environment)
            /// </summary>
            ODMACL_ProcessInApp = 3,
            /// <summary>
            /// The user wants to save the document in its local directory
            /// </summary>
            ODMACL_DocumentSave = 4,
            /// <summary>
            /// The user wants to discard the changes that were made since the document was opened
            /// </summary>
            ODMACL_DocumentDiscard = 5,
            /// <summary>
            /// The document is unchanged
            /// </summary>
            ODMACL_DocumentUnchanged = 6,
            /// <summary>
            /// The user wants to open without updating the references
            /// </summary>
            ODMACL_RefsDoNotReload = 7,
            #endregion
        }

        /// <summary>
        /// The type of document
        /// </summary>
        public enum DocumentType
        {
            /// <summary>
            /// A normal document or the current document
            /// </summary>
            DOCUMENTTYPE_Default = 0,
            /// <summary>
            /// A normal document or the current document
            /// </summary>
            DOCUMENTTYPE_Current = 0,
            /// <summary>
            /// A reference
            /// </summary>
            DOCUMENTTYPE_Reference = 1,
            /// <summary>
            /// A block
            /// </summary>
            DOCUMENTTYPE_Block = 2,
            /// <summary>
            /// An insert
            /// </summary>
            DOCUMENTTYPE_Insert = 3,
            /// <summary>
            /// A template file
            /// </summary>
            DOCUMENTTYPE_Template = 4
        }

        /// <summary>
        /// The mode for opening a document
        /// </summary>
        public enum DocumentOpenMode
        {
            /// <summary>
            /// The default method: device-dependent
            /// </summary>
            DOCUMENTOPEN_Default = 0,
            /// <summary>
            /// Read only
            /// </summary>
            DOCUMENTOPEN_ReadOnly = 1,
            /// <summary>
            /// Retrieve a local copy of the most recent version
            /// </summary>
            DOCUMENTOPEN_ReferenceCopy = 2,
            /// <summary>
            /// Read or write
            /// </summary>
            DOCUMENTOPEN_ReadOrWrite = 3
        }

        /// <summary>
        /// Defines the possible types of messages that can 
        /// be written or displayed through the DMS Connector.
        /// </summary>
        /// <remarks>
        /// The messages written to files or to Windows Event Log are prepended 
        /// with the message type.
        /// If the message should be logged and/or displayed through the message box 
        /// then the value of the message box style parameter may be added to the message type.
        /// </remarks>
        public enum LOGGER_SEVERITY
        {
            /// <summary>
            /// Designates very sever error events that will presumably lead the ODMA Connector and/or AutoCAD or its Add-Ins to abrupt termination.
            /// </summary>
            LOG_FATAL = 0,
            /// <summary>
            /// Error condition message.
            /// These messages are important though the application can, possibly, recover from them. 
            /// An example could be an unexpected error while working with the DMS.
            /// </summary>
            LOG_ERROR = -1,
            /// <summary>
            /// Warning message.
            /// These messages give further information about a possible error.
            /// </summary>
            LOG_WARNING = -2,
            /// <summary>
            /// Informational message.
            /// Important message about the health of the system, for example a connection is being made to the DMS Server.
            /// </summary>
            LOG_INFO = -3,
            /// <summary>
            /// Message for debugging purposes.
            /// Should contain fine-grained information about the application's state and flow for debugging purpose.
            /// </summary>
            LOG_DEBUG = -4,
            /// <summary>
            /// Message for in depth debugging.
            /// Generally exists only in the most verbose logger and contain the most detailed information.
            /// </summary>
            LOG_TRACE = -5
        }

        /// <summary>
        /// Indicator when closing a document
        /// </summary>
        public enum OdmaClientDocumentCloseType
        {
            /// <summary>
            /// None:  Keep current state
            /// </summary>
            None = 0,
            /// <summary>
            /// Free : Check in the document if it is under edit and delete the local copy if possible.
            /// </summary>
            Free = 1,
            /// <summary>
            /// Checkin : Do not removed checkout
            /// </summary>
            Checkin = 2,
            /// <summary>
            /// Checkin_PurgeLocalCopy : Save a new version
            /// </summary>
            Checkin_PurgeLocalCopy = 3
        }

        /// <summary>
        /// The type of attachment of the a reference
        /// </summary>
        public enum OdmaReferenceType
        {
            /// <summary>
            /// None: not rightly defined
            /// </summary>
            REFERENCETYPE_None = -1,
            /// <summary>
            /// Attachment (DWG, DGN)
            /// </summary>
            REFERENCETYPE_Attachment = 0,
            /// <summary>
            /// Overlay (DWG only)
            /// </summary>
            REFERENCETYPE_Overlay = 1,
            /// <summary>
            /// Image (non CAD files)
            /// </summary>
            REFERENCETYPE_Image = 2,
            /// <summary>
            /// Underlay (DWF)
            /// </summary>
            REFERENCETYPE_DWF_Underlay = 3,
            /// <summary>
            /// Underlay (DGN)
            /// </summary>
            REFERENCETYPE_DGN_Underlay = 4,
            /// <summary>
            /// Datalink reference (MSDS)
            /// </summary>
            REFERENCETYPE_Datalink = 5,
            /// <summary>
            /// Sheets in layout DM (dialog manager) view
            /// </summary>
            REFERENCETYPE_Sheet = 6
        }

        /// <summary>
        /// The type of reset on a reference
        /// </summary>
        public enum ReferenceResetType
        {
            /// <summary>
            /// Keep the reference unchanged
            /// </summary>
            REFERENCERESETTYPE_Unchanged = 0,
            /// <summary>
            /// All references reset
            /// </summary>
            REFERENCERESETTYPE_All = 1
        }

        /// <summary>
        /// The method for saving a document
        /// </summary>
        public enum DocumentSaveAsType
        {
            /// <summary>
            /// Do not use the existing document
            /// </summary>
            DoNotUseExistingDocument = 0,
            /// <summary>
            /// Use existing document and allow overwrite
            /// </summary>
            UseExistingDocumentAllowOverwrite = 1,
            /// <summary>
            /// Use existing document and do not allow overwrite
            /// </summary>
            UseExistingDocumentNotAllowOverwrite = 2,
        }
        #endregion

        #region ODMAClient functions
        /// <summary>
        /// Starts ODMA dma client using managed arx
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_initializeW", CharSet = CharSet.Unicode)]
        public static extern UInt32 initialize( IntPtr mainWindow, String applicationID);

        /// <summary>
        /// Turn off ODMA for this instance of the application
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_uninitialize")]
        public static extern UInt32 uninitialize();

        /// <summary>
        /// Determines whether AutoCAD is having the only ODMA linkage instance
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_isTheFirstInstance")]
        public static extern UInt32 isTheFirstInstance();

        /// <summary>
        /// Get the install path for ODMCL.DLL
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_getInstallPathW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes getInstallPath(System.Text.StringBuilder applicationID);

        /// <summary>
        /// Allow to select and open a document
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSelectAndOpenW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentSelectAndOpen(System.Text.StringBuilder path, int bufferSize,
            ref DocumentOpenMode pOpenMode, DocumentType docType, String dialogTitle,
            String sFilter);

        /// <summary>
        /// Allow to select and open a document - enhanced version
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSelectAndOpenExW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentSelectAndOpenEx(System.Text.StringBuilder path,
           int bufferSize, ref DocumentOpenMode pOpenMode, DocumentType docType, String dialogTitle,
           UInt32 flags, String sFilter);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentsSelectAndOpenW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentsSelectAndOpen(IntPtr path, ref short wDocumentsCount,
            ref DocumentOpenMode pOpenMode, DocumentType docType, String dialogTitle,
            String format);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentOpenW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes documentOpen(String documentID,
            System.Text.StringBuilder path, int bufferSize, int silentMode,
            ref DocumentOpenMode openMode, DocumentType docType);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_currentDocumentSetIDW", CharSet = CharSet.Unicode)]
        public static extern void currentDocumentSetID(IntPtr docID, String documentPath);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentSaveAsW", CharSet = CharSet.Unicode)]
        public static extern UInt32 odmaDocumentSaveAs(String documentOdmaId, System.Text.StringBuilder newDocumentOdmaId, bool silent, DocumentSaveAsType type);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentClose")]
        public static extern UInt32 documentClose(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentMarkForClosing")]
        public static extern UInt32 documentMarkForClosing(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentFinishClosing")]
        public static extern UInt32 documentFinishClosing();

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_getDocumentPathByOdmaId", CharSet = CharSet.Unicode)]
        public static extern UInt32 getDocumentPathByOdmaId(String odmaId, System.Text.StringBuilder path, int bufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentsCloseAll")]
        public static extern UInt32 documentsCloseAll();

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_haveDocumentsToClose")]
        public static extern UInt32 haveDocumentsToClose();

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentCloseSilent")]
        public static extern UInt32 documentCloseSilent(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentCloseAndCheckIn")]
        public static extern UInt32 documentCloseAndCheckIn(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSetModified")]
        public static extern UInt32 documentSetModified(IntPtr docID,  Int32 modified);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentCanClose")]
        public static extern UInt32 documentCanClose(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentIsOpened")]
        public static extern UInt32 documentIsOpened(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentIsFromDmsW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentIsFromDms(string documentID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentProperties")]
        public static extern UInt32 documentProperties(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSave")]
        public static extern ErrorCodes documentSave(IntPtr docID, Int32 bAllowPromptSaveAs, Int32 bForceUpdateServerCopy, Int32 bShowCommentDlg);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentGetIDAndPathW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes documentGetIDAndPath(IntPtr docID,
            System.Text.StringBuilder documentID, int idBufferSize,
            System.Text.StringBuilder path, int pathBufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentDelete")]
        public static extern UInt32 documentDelete(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_specialDocumentCloseW", CharSet = CharSet.Unicode)]
        public static extern UInt32 specialDocumentClose(DocumentType documentType, String strFileName, 
            bool bShowCommentDlg);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_specialDocumentDrop")]
        public static extern UInt32 specialDocumentDrop(DocumentType documentType);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_specialDocumentGetDocIDAndPathW", CharSet = CharSet.Unicode)]
        public static extern UInt32 specialDocumentGetDocIDAndPath(DocumentType documentType,
            System.Text.StringBuilder documentID, int IDBufferSize,
            System.Text.StringBuilder path, int pathBufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_specialDocumentGetFullPathW", CharSet = CharSet.Unicode)]
        public static extern UInt32 specialDocumentGetFullPath(DocumentType documentType,
            System.Text.StringBuilder path, int pathBufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaGetFolderODMAIDW", CharSet = CharSet.Unicode)]
        public static extern bool odmaGetFolderODMAID(int lFolderId, System.Text.StringBuilder folderODMAID, int lBufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_specialDocumentGetInfoW", CharSet = CharSet.Unicode)]
        public static extern void specialDocumentGetInfo(DocumentType documentType, int propertyType,
            System.Text.StringBuilder propertyValue, int bufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_messageBoxW", CharSet = CharSet.Unicode)]
        public static extern UInt32 messageBox(String text, int style);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentGetInfoW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes documentGetInfo(IntPtr docID,
            int propertyType, System.Text.StringBuilder propertyValue, int bufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentGetInfoW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes odmaDocumentGetInfo(String docOdmaID,
            int propertyType, System.Text.StringBuilder propertyValue, int bufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentLockW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes odmaDocumentLock(String docOdmaID,int flags );

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSetInfoW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentSetInfo(IntPtr docID,
            int propertyType, string propertyValue);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentSetInfoW", CharSet = CharSet.Unicode)]
        public static extern void odmaDocumentSetInfo(String docOdmaID,
            int propertyType, string propertyValue);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceAttachSelectedW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceAttachSelected(IntPtr docID,
            UInt64 ui64RefElemId, OdmaReferenceType attachmentType,
            string strFileName, long mastermodelId, long modelid);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceAttachCopy")]
        public static extern UInt32 documentReferenceAttachCopy(IntPtr docID,
            UInt64 ui64ExistingRefElemId, UInt64 ui64NewRefElemId, long mastemodelid, long modelid);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceDetachW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceDetach(IntPtr docID,
            String referencePath, UInt64 ui64RefElemId);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceReAttachW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceReAttach(IntPtr docID,
            String referencePath, UInt64 ui64RefElemId);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceOpenW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceOpen(IntPtr docID,
            String sourceReferencePath, System.Text.StringBuilder referencePath, int referencePathLength,
            UInt64 ui64RefElemId, IntPtr ptr, int depth, OdmaReferenceType attachmentType, bool openNonSelectedReferences,  bool allowReloadReferences, bool donotFetchReferences, bool noProgressBarOnFetch);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceIsOpenedW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceIsOpened(IntPtr docID,
            String referencePath);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceCloseW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceClose(IntPtr docID,
            String referencePath);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceCloseAll")]
        public static extern UInt32 documentReferenceCloseAll(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceFindW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceFind(IntPtr docID,
            String referencePath, UInt64 ui64RefElemId, Int32 localCopies,
            System.Text.StringBuilder documentOdmaID, Int32 documentOdmaIDLength);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceGetFullPathW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceGetFullPath(IntPtr docID,
           UInt64 ui64RefElemId, String referencePath, System.Text.StringBuilder referenceFullPath,
            Int32 referenceFullPathLength);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceGetODMAIDW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceGetODMAID(IntPtr docID,
           UInt64 ui64RefElemId, String referencePath, System.Text.StringBuilder referenceODMAID,
            Int32 referenceODMAIDLength);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferencesReset")]
        public static extern UInt32 documentReferencesReset(IntPtr docID,
            ReferenceResetType resetType);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentUpdateAttributesW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentUpdateAttributes(IntPtr docID, String mappingName);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentRefreshAttributesW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentRefreshAttributes(IntPtr docID, String mappingName);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentMustUpdateAttributesOnOpenW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentMustUpdateAttributesOnOpen(IntPtr docID, String mappingName);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentGetAttributeW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentGetAttribute(IntPtr docID, String mappingName,
            String attributeClass, String attributeName,
            System.Text.StringBuilder attributeBuffer, int attributeBufferLen, int hierarchyOffset);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSetAttributeW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentSetAttribute(IntPtr docID, String mappingName,
             String attributeClass, String attributeName,
             String attributeValue, int updateNow);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentStopPollingForSet")]
        public static extern UInt32 documentStopPollingForSet(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_bufferFree")]
        public static extern UInt32 bufferFree(ref byte[] bufferToFree);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_IsSameFileW", CharSet = CharSet.Unicode)]
        public static extern UInt32 IsSameFile(string file1, string file2);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_setConnectionInfo")]
        public static extern UInt32 setConnectionInfo(string datasource, string userName, string password);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_SetReferencePathMode")]
        public static extern UInt32 SetReferencePathMode(int referencePathMode);

        /// <summary>
        /// Write a message to the ODMA log
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_writeLogMessageW", CharSet = CharSet.Unicode)]
        public static extern UInt32 writeLogMessage(LOGGER_SEVERITY messageType, string message);

        /// <summary>
        /// Check if a given odmaID is referenced
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_isDocumentReferenceSelectedW", CharSet = CharSet.Unicode)]
        public static extern UInt32 isDocumentReferenceSelected(IntPtr docID,
            String referenceOdmaID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_OpenReferenceAsNewDocumentW", CharSet = CharSet.Unicode)]
        public static extern UInt32 OpenReferenceAsNewDocument(IntPtr masterDocID, UInt64 refElemId, string referencePath, ref bool bReadOnly);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_OpenReferenceForEditW", CharSet = CharSet.Unicode)]
        public static extern UInt32 OpenReferenceForEdit(IntPtr docID, UInt64 refElemId, string strRefFileName);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_CloseReferenceForEdit")]
        public static extern UInt32 CloseReferenceForEdit(IntPtr docID);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_NewDocumentW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes NewDocument(System.Text.StringBuilder docOdmaID, UInt32 flags, String format, String location);

        /// <summary>
        /// Attach a given document to the current document as an attachment, overlay, or image
        /// </summary>
        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceAttachW", CharSet = CharSet.Unicode)]
        public static extern UInt32 documentReferenceAttach(IntPtr docID,
            String odmaID, UInt64 ui64RefElemId, OdmaReferenceType attachmentType, int masterModelId, int modelId);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentReferenceAttachW", CharSet = CharSet.Unicode)]
        public static extern UInt32 odmaDocumentReferenceAttach(String masterOdmaID,
            String referenceOdmaID, UInt64 ui64RefElemId, OdmaReferenceType attachmentType, int masterModelId, int modelId);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_RemoveWM_Quit")]
        public static extern void RemoveWM_Quit();

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentCloseW", CharSet = CharSet.Unicode)]
        public static extern UInt32 odmaDocumentClose(String documentOdmaId, bool silent);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaFolderGetInfoW", CharSet = CharSet.Unicode)]
        public static extern ErrorCodes odmaFolderGetInfo(String folderOdmaId, int propertyType, System.Text.StringBuilder propertyValue, int bufferSize);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaSelectFolderW", CharSet = CharSet.Unicode)]
        public static extern UInt32 odmaSelectFolder(System.Text.StringBuilder folderOdmaId, ref UInt32 dwFlags);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaFindDocumentInFolderW", CharSet = CharSet.Unicode)]
        public static extern UInt32 odmaFindDocumentInFolder(int lFolderId, String documentFileName, System.Text.StringBuilder documentOdmaId);

        [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetLocaleW")]
        public static extern IntPtr unsafe_GetLocale();

        public static string GetLocale()
        {
            IntPtr ptr = unsafe_GetLocale();
            return Marshal.PtrToStringUni(ptr);
        }

        [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetAppDataFolderW")]
        static extern IntPtr unsafe_GetAppDataFolder();

        public static string GetAppDataFolder()
        {
            IntPtr ptr = unsafe_GetAppDataFolder();
            return Marshal.PtrToStringUni(ptr);
        }

        [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_PushCurrentDocument")]
        public static extern void PushCurrentDocument();

        [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_PopCurrentDocument")]
        public static extern void PopCurrentDocument();

        [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetDmsEnabled")]
        public static extern bool GetDmsEnabled();

        [DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetWinCultureCodeW")]
        static extern IntPtr unsafe_GetWinCultureCode();

        public static string GetWinCultureCode()
        {
            IntPtr ptr = unsafe_GetWinCultureCode();
            return Marshal.PtrToStringUni(ptr);
        }

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentLock")]
        public static extern ErrorCodes documentLock(IntPtr docID, int flags);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentUnlock")]
        public static extern ErrorCodes documentUnlock(IntPtr docID, OdmaClientDocumentCloseType type, int flags);

        [DllImport("idodmacl.dll", EntryPoint = "odmaClient_odmaDocumentUpdateLocalCopy")]
        public static extern ErrorCodes DocumentUpdateLocalCopy(String documentOdmaId, System.Text.StringBuilder fileName, bool updateReferences);

       #endregion functions
    }
}
