using System;
using System.Text;
using System.Runtime.InteropServices;

using DranoTo;


namespace DmxImportExport
{
    /// <summary>
    /// Helper for exporting XML data to DMS
    /// </summary>
    public abstract class ImportExport
    {
        #region "Constants"

        /// <summary>
        /// File Suffix of Imported System Map
        /// </summary>
        public const string ImportedSystemMapName = "_SystemMap.dmx";
        /// <summary>
        /// Default Command File Suffix
        /// </summary>
        public const string ScriptFileSuffix = ".aam";
        /// <summary>
        /// Default GUID Map File Suffix
        /// </summary>
        public const string GuidMapFileSuffix = ".guid";
        /// <summary>
        /// Section Document in GUID Map File
        /// </summary>
        public const string GuidMap_DocSection = "[Documents]";
        /// <summary>
        /// Guid Splitter in GUID Map File
        /// </summary>
        public const char GuidMap_GuidSplitter = '=';
        /// <summary>
        /// Defined as "\"
        /// </summary>
        public const char PathSeparator = '\\';
        /// <summary>
        /// PM does not appear to support long path.  We use this unsafe length to replace MAX_PATH length(260)
        /// </summary>
        public const int PathMaxLength = 1024;
        public const int OFN_OVERWRITEPROMPT = 0x00000002;

        #endregion

        #region "Methods"

        #region "DLL Method (DM)"

        /// <summary>
        /// Fetches a number of documents with a specified name.
        /// function fetches documents based on their GUID(Global Unique Identifier) through a single call.
        /// Evaluation flags
        /// AADMS_DOC_FETCH_LOCK : the specified document will be locked(Communications Manager will decide
        /// on the locker, i.e. the current user).
        /// If the set of set members is to be evaluated with their root, the use of this flag implicates
        /// the locking of all involved documents.
        /// AADMS_DOC_FETCH_REFRESH : printed sheets are not extracted.
        /// The cached evaluated documents will be refreshed.
        /// AADMS_DOC_FETCH_CACHED_IF_UPTODATE : struct items, R&Is and internal GUIDs are not extracted.
        /// If the cached is up to date(i.e. unmodified), it will be fetched,
        /// otherwise the evaluated version will be extracted.
        /// AADMS_DOC_FETCH_MASTER_AS_SET : responsible manager should treat all documents as set.
        /// Opening Support Flags
        /// AADMS_DOC_OPEN : AADMS_CITEM_IGNOREEXPORT
        /// It plays a very similar role to the AADMS_DOC_DATALOSS, but it's only related to the current
        /// application.
        /// Via application , the user is informed that the specified document has already been extracted
        /// and currently there is at least one application who has opened it.The user will be prompted
        /// to answer relating to a possible overwrite.
        /// 
        /// </summary>
        [DllImport("dmawin.dll", CharSet = CharSet.Unicode)]
        public static extern Int32 aaApi_FetchDocuments2(uint fetchFlags,
                                                        uint opFlags,
                                                        Int32 docCount,
                                                        System.IntPtr docs,
                                                        System.IntPtr pDocumentGuids,
                                                        [MarshalAs(UnmanagedType.LPWStr)] String lpctstrWorkdir,
                                                        [MarshalAs(UnmanagedType.LPWStr)] String pComments,
                                                        [MarshalAs(UnmanagedType.LPWStr), In, Out] StringBuilder lptstrFileName,
                                                        Int32 lBufferSize,
                                                        [MarshalAs(UnmanagedType.IUnknown)] Object chklistset);


        /// <summary>
        /// FileDlg brings a file dialog based on parameter flag in the parent window. If the AADMS_DLG_MULTI flag is not involved then
        /// * only one file can be selected
        /// Used flags
        /// AADMS_DLG_FILTERED : the files will be filtered by the specified extensions
        /// e.g. "Images(*.gif)¦*.gif¦Images(*.jpg)¦*.jpg"
        /// AADMS_DLG_MULTI : allows multi-selection
        /// AADMS_DLG_TAGBASED : tagging based dialog is brought up
        /// AADMS_DLG_SHOW_OPEN : In this case dwFileBufferSize must be indicated
        /// AADMS_DLG_FORCE_FS : Dialog always NT file system dialog
        /// </summary>
        [DllImport("dmactrl.dll", CharSet = CharSet.Unicode)]
        public static extern Int32 aaApi_FileDlg(System.IntPtr hParentWnd,
                                                bool bDlgOpen,
                                                [MarshalAs(UnmanagedType.LPWStr)] String lpctstrDlgTitle,
                                                [MarshalAs(UnmanagedType.LPWStr)] String lpctstrDefExt,
                                                StringBuilder lptstrFileName,
                                                Int16 dwFileBufferSize,
                                                Int16 dwFlags,
                                                [MarshalAs(UnmanagedType.LPWStr)] String lpctstrFilter);

        /// <summary>
        /// This function opens a "select project" dialog based in the parent window.
        /// The dialog offers all imported systems maps(in which the user has READ permission) in a treeview.
        /// </summary>
        /// <param name="hParentWnd">The parent window of the dialog</param>
        /// <param name="lpctstrDlgTitle">dialog title</param>
        /// <param name="projectId">The id of the project should be pre-selected</param>
        [DllImport("dmawin.dll", CharSet = CharSet.Unicode)]
        public static extern Int32 aaApi_SelectProjectDlg(System.IntPtr hParentWnd,
                                                                [MarshalAs(UnmanagedType.LPWStr)] String lpctstrDlgTitle,
                                                                Int32 projectId);


        /// <summary>
        /// Clients can resolve project ID’s to unique project GUID’s by using the function aaApi_GetProjectGUIDsByIds().
        /// </summary>
        /// <param name="lItemCount">Specifies the size of the arrays pointed to by pProjGuids and lpIds</param>
        /// <param name="plProjectIds">Points to an array of id's of the projects</param>
        /// <param name="pProjGuids">Points to an array of GUID's of the projects</param>
        /// <returns>Returns TRUE if successful, or FALSE otherwise. To get extended error information, call aaApi_GetLastExceptionCode</returns>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetProjectGUIDsByIds(Int32 lItemCount,
                                                            ref Int32 plProjectIds,
                                                            out Guid pProjGuids);


        /// <summary>
        /// Resolves project GUID's into project ID's.
        /// </summary>
        /// <param name="lItemCount">Specifies the number of items that are pointed to by pProjGuids.</param>
        /// <param name="pProjGuids">Points to an array of GUID's of the projects</param>
        /// <param name="plProjectIds">Points to an array of id's of the projects</param>
        /// <returns>Returns TRUE if successful, or FALSE otherwise. To get extended error information, call aaApi_GetLastExceptionCode</returns>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetProjectIdsByGUIDs(Int32 lItemCount,
                                                            ref Guid pProjGuids,
                                                            out Int32 plProjectIds);


        /// <summary>
        /// AaApi_GetDocumentGUIDsByIds() resolves document ID’s into a GUID’s data
        /// </summary>
        /// <param name="lItemCount">Specifies the size of the arrays that pointed to by pDocGuids and pDocIds.</param>
        /// <param name="pDocIds">Points to an array of AaDocItem items which identify specify document IDs.</param>
        /// <param name="pDocGuids">Points to an array of GUIDs to be resolved</param>
        /// <returns>Returns TRUE if successful, or FALSE otherwise. To get extended error information, call aaApi_GetLastExceptionCode</returns>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetDocumentGUIDsByIds(Int32 lItemCount,
                                                                ref AaDocItem pDocIds,
                                                                ref Guid pDocGuids);


        /// <summary>
        /// AaApi_GetDocumentIdsByGUIDs() resolves document GUID’s into a ID’s data.
        /// </summary>
        /// <param name="lItemCount">Specifies the number of items that are pointed to by pDocGuids.</param>
        /// <param name="pDocGuids">Points to an array of GUID's which should be resolved</param>
        /// <param name="pDocIds">Points to an array of AaDocItem items which identify specify document IDs.</param>
        /// <returns>Returns TRUE if successful, or FALSE otherwise. To get extended error information, call aaApi_GetLastExceptionCode</returns>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetDocumentIdsByGUIDs(Int32 lItemCount,
                                                                ref Guid pDocGuids,
                                                                ref AaDocItem pDocIds);




        /// <summary>
        /// aaApi_CreateDocument() creates a new entry in the DMS data base that has no object type assigned to it yet.
        /// The only required information parameters are the file name and the object type Id.
        /// </summary>
        /// <param name="plDocumentId">ID of additional object type</param>
        /// <param name="lProjectId">Identifying project</param>
        /// <param name="lStorageId">storage area identifier</param>
        /// <param name="lFileType">File Type</param>
        /// <param name="lItemType">Object Type</param>
        /// <param name="lApplicationId">Application</param>
        /// <param name="lDepartmentId">Department</param>
        /// <param name="lWorkspaceProfileId">Workspace ID</param>
        /// <param name="lpctstrSourceFile">path name of source file</param>
        /// <param name="lpctstrFileName">File Name</param>
        /// <param name="lpctstrName">Document Name</param>
        /// <param name="lpctstrDesc">Descriptive name</param>
        /// <param name="lpctstrVersion">Version</param>
        /// <param name="bLeaveOut">Leave out of active tree?</param>
        /// <param name="ulFlags">Additional flags</param>
        /// <param name="lptstrWorkingFile">Working file name</param>
        /// <param name="lBufferSize">sizeof the buffer</param>
        /// <param name="plAttributeId">Attributes </param>
        /// <returns>Returns TRUE if successful, or FALSE otherwise. To get extended error information, call aaApi_GetLastExceptionCode</returns>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_CreateDocument(ref Int32 plDocumentId,
                                                       Int32 lProjectId,
                                                       Int32 lStorageId,
                                                       Int32 lFileType,
                                                       Int32 lItemType,
                                                       Int32 lApplicationId,
                                                       Int32 lDepartmentId,
                                                       Int32 lWorkspaceProfileId,
                                                       [MarshalAs(UnmanagedType.LPWStr)] String lpctstrSourceFile,
                                                       [MarshalAs(UnmanagedType.LPWStr)] String lpctstrFileName,
                                                       [MarshalAs(UnmanagedType.LPWStr)] String lpctstrName,
                                                       [MarshalAs(UnmanagedType.LPWStr)] String lpctstrDesc,
                                                       [MarshalAs(UnmanagedType.LPWStr)] String lpctstrVersion,
                                                       bool bLeaveOut,
                                                       UInt32 ulFlags,
                                                       [MarshalAs(UnmanagedType.LPWStr), In, Out] StringBuilder lptstrWorkingFile,
                                                       Int32 lBufferSize,
                                                       ref Int32 plAttributeId);


        /// <summary>
        /// This function fetches an evaluated document from the server.
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GUIDFetchDocumentFromServer(uint fetchFlags,
                                                                    ref Guid docGuid,
                                                                    [MarshalAs(UnmanagedType.LPWStr)] String lpctstrWorkdir,
                                                                    [MarshalAs(UnmanagedType.LPWStr), In, Out] StringBuilder lptstrFileName,
                                                                    Int32 lBufferSize);

        /// <summary>
        /// This function gets current session
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetCurrentSession2(ref UInt64 session);

        /// <summary>
        /// This function sets current session
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_SetCurrentSession2(UInt64 session);

        /// <summary>
        /// This function returned error message in a message string.
        /// Call aaApi_GetLastException before calling aaApi_GetLastErrorMessage.
        /// This function returns NULL if no error has occurred .
        /// </summary>
        [DllImport("dmsgen.dll", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr aaApi_GetLastErrorMessage();

        /// <summary>
        /// Determine the currently logged in user is administrator.
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_IsCurrentUserAdmin();


        /// <summary>
        /// This function pushes a document from the local workspace to the server.
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GUIDPushDocumentToServer(DocPushFlags flags,
                                                                  ref Guid pDocGuid,
                                                                  [MarshalAs(UnmanagedType.LPWStr)] String comment);

        /// <summary>
        /// This function returns a string description of the full path of a project, starting with "Library" root directory level
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_GetProjectNamePath2(Int32 lProjectId,
                                                                   bool bUseDesc,
                                                                   char tchSeparator,
                                                                   [MarshalAs(UnmanagedType.LPWStr), In, Out] StringBuilder lptstrBuffer,
                                                                   Int32 lBufferLen);


        /// <summary>
        /// Creates a new project entry.
        /// This method creates a project container; creation of the project also triggers the corresponding folder commands to be executed in the namespace.
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_CreateProject(out Int32 plProjectId,
                                                    Int32 lParentId,
                                                    Int32 lStorageId,
                                                    Int32 lManagerId,
                                                    Int32 lType,
                                                    Int32 lWorkFlowId,
                                                    Int32 lWorkspaceProfileId,
                                                    Int32 lAccFromProject,
                                                    [MarshalAs(UnmanagedType.LPWStr)] String lpctstrName,
                                                    [MarshalAs(UnmanagedType.LPWStr)] String lpctstrDesc);

        /// <summary>
        /// aaApi_GetCurrentUserId() returns the WIN NT User ID.
        /// </summary>
        [DllImport("dmscli.dll", CharSet = CharSet.Unicode)]
        public static extern Int32 aaApi_GetCurrentUserId();

        /// <summary>
        /// This function sends a notification message to DMS upon changes the user made on documents.
        /// lParentNo gives the GUI the information on which folder the notification should be displayed.
        /// If set to 0 notifies car, but not folder.
        /// </summary>
        [DllImport("dmawin.dll", CharSet = CharSet.Unicode)]
        public static extern bool aaApi_SendNotifyMessage(ref LPAANOTIFY lpAANotify);
        #endregion "DLL Method (DM)"


		/// <summary>
		/// Exports the knSystem and all loaded documents with a GUI
		/// </summary>
		/// <param name="knSystem"></param>
		/// <param name="rootProject">Project in which the root-moap and the refmaps will be created</param>
        /// <param name="documents"></param>
        public static void Export(KNSystem knSystem, KNProject rootProject, KNDocument[] documents)
        {
            ExportProcessor processor = new ExportProcessor(knSystem, rootProject, documents);
            WizardForm wizardForm = new WizardForm(processor);
            wizardForm.ShowDialog();
        }
		

        /// <summary>
        /// Simply executes the import of the knSystem - no GUI
        /// </summary>
        /// <param name="knSystem"></param>
        public static void Import(KNSystem knSystem)
        {
            Import(knSystem, null);
        }


		/// <summary>
		/// Simply executes the import of the knSystem - no GUI
		/// </summary>
		/// <param name="knSystem"></param>
		/// <param name="project">project in which to store the documents</param>
        public static void Import(KNSystem knSystem, KNProject project)
        {
            ImportProcessor processor = new ImportProcessor(knSystem, project);
            WizardForm wizardForm = new WizardForm(processor);
            wizardForm.ShowDialog();
        }

        #endregion

        #region "Public members"


        #region "Enums"

        /// <summary>
        /// Document Notify ID
        /// </summary>
        [Flags]
        public enum DocumentNotifyMessageIDs : uint
        {
            /// <summary>
            /// first notification message id
            /// </summary>
            AANOTIFY_DOC_FIRST = 100,
            /// <summary>
            /// AANOTIFY_DOC_FIRST
            /// </summary>
            AANOTIFY_DOC_CREATED = AANOTIFY_DOC_FIRST,

            /// <summary>
            /// AANOTIFY_DOC_FIRST + 1
            /// </summary>
            AANOTIFY_DOC_MODIFIED = AANOTIFY_DOC_FIRST + 1, 

            /// <summary>
            /// AANOTIFY_DOC_FIRST + 2
            /// </summary>
            AANOTIFY_DOC_DELETED = AANOTIFY_DOC_FIRST + 2,

            /// <summary>
            /// AANOTIFY_DOC_FIRST + 3
            /// </summary>
            AANOTIFY_DOC_STATUS = AANOTIFY_DOC_FIRST + 3
        }



        /// <summary>
        /// Folder Notify ID
        /// </summary>
        [Flags]
        public enum FolderNotifyMessageIDs : uint
        {
            /// <summary>
            /// first notification message id
            /// </summary>
            AANOTIFY_PROJECT_FIRST			= 1,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST
            /// </summary>
            AANOTIFY_PROJECT_CREATED		= AANOTIFY_PROJECT_FIRST,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 1
            /// </summary>
            AANOTIFY_PROJECT_MODIFIED		= AANOTIFY_PROJECT_FIRST + 1,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 2
            /// </summary>
            AANOTIFY_PROJECT_DELETED		= AANOTIFY_PROJECT_FIRST + 2,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 3
            /// </summary>
            AANOTIFY_PROJECT_WORKFLOW		= AANOTIFY_PROJECT_FIRST + 3,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 4
            /// </summary>
            AANOTIFY_PROJECT_REFRESH		= AANOTIFY_PROJECT_FIRST + 4,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 5
            /// </summary>
            AANOTIFY_PROJECT_DSCITEMCMDBYTYPE = AANOTIFY_PROJECT_FIRST + 5,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 6
            /// </summary>
            AANOTIFY_PROJECT_INST_MODIFIED  = AANOTIFY_PROJECT_FIRST + 6,
            /// <summary>
            /// AANOTIFY_PROJECT_FIRST + 7
            /// </summary>
            AANOTIFY_PROJECT_REFRESH_COMPONENTS = AANOTIFY_PROJECT_FIRST + 7,
            /// <summary>
            /// last notification message id
            /// </summary>
            AANOTIFY_PROJECT_LAST           = AANOTIFY_PROJECT_REFRESH_COMPONENTS
        }



        /// <summary>
        /// Fetch Flags
        /// </summary>
        [Flags]
        public enum FetchFlags : uint
        {
            /// <summary>
            /// Works cooperatively with aaApi_PushDocumentToServer or aaApi_PushDocumentToFile, private documents being checked out can be pushed 
            /// with the Evaluation Flag AADMS_DOCPUSH_LEAVECOPY.
            /// </summary>
            AADMS_DOCFETCH_CHECKOUT     = 0x0, 
            /// <summary>
            /// Transfer from database to local Workspace. This function transfers documents from the DMS DataBase to local Workspace.
            /// </summary>
            AADMS_DOCFETCH_EXPORT       = 0x0001, 
            /// <summary>
            /// only used if AADMS_DOCFETCH_EXPORT is set. It results in a nManual type process. It means that once the user has extracted a document he is in charge for it 
            /// (i.e. the document only will be updated in project container if the user exports it back to the database explicitly). 
            /// Used for inter-project copying.
            /// </summary>
            AADMS_DOCFETCH_COPYOUT      = 0x0002, 
            /// <summary>
            /// works with AADMS_DOCFETCH_EXPORT only, forces to re-extract and overwrite document
            /// </summary>
            AADMS_DOCFETCH_REFRESH      = 0x0004, 
            /// <summary>
            /// the specified document will be locked.
            /// In cooperative projects the fetching of a document has the function .checkout the file on the server, thus establishing a shared lock
            /// </summary>
            AADMS_DOCFETCH_LOCK         = 0x0008, 
            /// <summary>
            /// uses local version named by GUID, which is already present in cache folder. Works only with AADMS_DOCFETCH_EXPORT
            /// </summary>
            AADMS_DOCFETCH_USE_UPTODATECOPY     = 0x0010, 
            /// <summary>
            /// even if AADMS_DOCFETCH_EXPORT is specified allow export of documents being checked out by other users.
            /// </summary>
            AADMS_DOCFETCH_ACCEPT_CHECKOUTS     = 0x0020,
            /// <summary>
            /// Copyout master document to be linked in visio file
            /// </summary>
            AADMS_DOCFETCH_COPYOUT_MASTER       = 0x0040, 
            /// <summary>
            /// (docGuid specifies the set!) set members are to be evaluated.
            /// </summary>
            AADMS_DOCFETCH_AS_SET_MEMBERS       = 0x1000,
            /// <summary>
            /// Works with AADMS_DOCFETCH_AS_SET_MEMBERS only, export all references of satellites
            /// </summary>
            AADMS_DOCFETCH_EXPORT_REFERENCES    = 0x2000, 
            /// <summary>
            /// topics can be fetched corresponding to a specific reading order allocation. topicId(!=0) and setId(!=0) must be transferred.
            /// </summary>
            AADMS_DOCFETCH_CHANGE_SET_ID        = 0x4000,
            /// <summary>
            /// ignore customized directories for fetching (use the Vault directory)
            /// </summary>
            AADMS_DOCFETCH_USE_VAULT_DIRS       = 0x8000, 
            /// <summary>
            /// do not evaluate master (can be used, if you don't want  to change name space resolution state by GUI)
            /// </summary>
            AADMS_DOCFETCH_IGNORE_MASTER        = 0x10000, 
            /// <summary>
            /// create local view file in addition to real view file
            /// </summary>
            AADMS_DOCFETCH_GIVE_OUT             = 0x20000, 
            /// <summary>
            /// document is marked as view
            /// </summary>
            AADMS_DOCFETCH_MARK_AS_VIEW         = 0x40000, 
            /// <summary>
            /// document is checked out as view, but file is removable
            /// </summary>
            AADMS_DOCFETCH_VIEW                 = 0x40002, 
            /// <summary>
            /// if flag is active, the document fetch will not be protocoled for auditing by the web interface
            /// </summary>
            AADMS_DOCFETCH_NO_AUDIT_TRAIL       = 0x80000, 
            /// <summary>
            /// Open or Import contains an .MRU (Most Recently Used) file with an index of "how many times the document was opened", "when the
            /// document was last opened", etc., which is also respected by the .MRU view.
            /// </summary>
            AADMS_DOCFETCH_ADD_TO_MRU           = 0x100000, 
            /// <summary>
            /// no uptodatecopy is used (either from CACHE or GUID)
            /// </summary>
            AADMS_DOCFETCH_IGNORE_UPTODATECOPY  = 0x200000,
            /// <summary>
            /// fetching is forced, if the uptodatecopy is up to date
            /// </summary>
            AADMS_DOCFETCH_IGNORE_EXPORT        = 0x400000, 
            /// <summary>
            /// documents, which are referenced by the fetched documents do not share their document set
            /// </summary>
            AADMS_DOCFETCH_DO_NOT_CHANGE_SET_ID_FOR_CHECKED_OUT_REFERENCES  = 0x200000, 
            /// <summary>
            ///  evaluate/fetch document from database without locking it. If already checked out, it will behave like AADMS_DOCFETCH_CHECKOUT or _LOCK
            /// </summary>
            AADMS_DOCFETCH_SHARED_CHECKOUT      = 0x1000000, 
            /// <summary>
            /// if already checked out (on local machine), it will behave like AADMS_DOCFETCH_EXPORT
            /// </summary>
            AADMS_DOCFETCH_SHARED_EXPORT        = 0x1000001, 
            /// <summary>
            /// satellites will be ignored. ("preview mode")
            /// </summary>
            AADMS_DOCFETCH_IGNORE_SATELLITES    = 0x8000000, 
            /// <summary>
            /// If the specified document is referenced by actually opened documents, which have to be rendered written-protected in this process, 
            /// the referencing modified master document shall be saved as "document_SET1.aw3". The master document, which actually 
            /// corresponds with the fetch order is extracted as normal.
            /// </summary>
            AADMS_DOCFETCH_MASTER_AS_SET        = 0x10000000, 
            /// <summary>
            /// delete redlines relation during extraction when nesting is off
            /// </summary>
            AADMS_DOCFETCH_IGNORE_REDLINE_REL   = 0x20000000,
            /// <summary>
            /// overrides AADMS_DOCFETCH_CONFIGURE_PUSH_NESTED_REFERENCES, AADMS_DOCFETCH_NESTED_REFERENCES is passed as prevailing!
            /// </summary>
            AADMS_DOCFETCH_NESTED_REFERENCES    = 0x40000000, 
            /// <summary>
            /// overrides AADMS_DOCFETCH_CONFIGURE_PUSH_NESTED_REFERENCES, AADMS_DOCFETCH_REDLINED_REFERENCES is passed as prevailing!
            /// </summary>
            AADMS_DOCFETCH_REDLINED_REFERENCES  = 0x80000000  
        }



        /// <summary>
        /// Document Push Flags
        /// </summary>
        [Flags]        
        public enum DocPushFlags : uint
        {
            /// <summary>
            /// keep file in local vault for refresh
            /// </summary>
            AADMS_DOCPUSH_LEAVECOPY = 0x0001, 
            /// <summary>
            /// update server document and update view database. If no document is transferred, the return code has the value of
            /// AADMS_ERR_NO_VALID_DATA.
            /// </summary>
            AADMS_DOCPUSH_UPDATE_SERVER     = 0x0002, 
            /// <summary>
            /// delete local file after pushing it to server. If - because of specific environment - the file being pushed isn’t deleted, afterwards the
            /// function returns the warning AADMS_WRN_LOCAL_FILE_NOT_DELETED.
            /// </summary>
            AADMS_DOCPUSH_DELETE_FILES      = 0x0004,
            /// <summary>
            /// If the flag AADMS_DOCPUSH_IMPORT is activated the transferred file is accepted and the aaApi_CpBarcodeStamp() / aaApi_CpAdemaStamp() functions are suppressed as well as the test for single local work directory.
            /// In version 9, this flag is ignored.
            /// </summary>
            AADMS_DOCPUSH_IMPORT            = 0x0008, 
            /// <summary>
            /// audit(s) all documents attached (regardless of the set)
            /// </summary>
            AADMS_DOCPUSH_ALL_MEMBERS       = 0x1000,
            /// <summary>
            /// This flag checks whether the document which is to be updated  is referenced by an opened document which is in turn is under the same
            /// document set (structure plan vs. topics). Within this case it is not possible to audit the corresponding document, either (because of  the
            /// nature of the cooperative environment). The pushing process is skipped and a master document switch is automatically performed by
            /// Communications Manager that integrates the aaApi_PushMasterChange() function call. In addition to that Communications Manager provides to
            /// different possibilities: (1) Only the master document switch is performed, (2) a repetitive switch command is performed with a “please wait”
            /// window appearing on the screen. It disappears whenever the switch command is being acknowledged by its correlation partner. The flag can be
            /// combined with the AADMS_DOCPUSH_UPDATE_SERVER flag.
            /// </summary>
            AADMS_DOCPUSH_CHECK_IF_USED_EXTERNALLY      = 0x2000,
            /// <summary>
            /// do not change local file, make sure to lock local
            /// </summary>
            AADMS_DOCPUSH_TREAT_AS_UPTODATE             = 0x8000, 
            /// <summary>
            /// allow pushing, even if overlappings exist
            /// </summary>
            AADMS_DOCPUSH_ALLOW_OVERLAPS                = 0x10000, 
            /// <summary>
            /// general information about the master document change of a document set. This flag instructs the management system to carry out the switch of the master
            /// document (except the master document).
            /// </summary>
            AADMS_DOCPUSH_MASTER_AS_SET                 = 0x10000000, 
            /// <summary>
            /// The flag is ignored during transfer to the server , but is used for saving store checksums, which indicates that the source document is also to be registered as not modified on the
            /// client side.
            /// </summary>
            AADMS_DOCPUSH_UNMODIFIED                    = 0x0010  
        }



        /// <summary>
        /// Set Types
        /// </summary>
        public enum SetTypes
        {   /// <summary>
            /// flat
            /// </summary>
            AADMS_STYPEMASK_FLAT            = 0x00010000,
            /// <summary>
            /// logical(structure document)
            /// </summary>
            AADMS_STYPEMASK_LOGICAL         = 0x00020000,    
            /// <summary>
            /// redline set
            /// </summary>
            AADMS_STYPEMASK_REDLINE         = 0x00080000,    
            /// <summary>
            /// Set is master set (i.e. n master and no set)
            /// </summary>
            AADMS_STYPEMASK_REF             = 0x00100000,    
            /// <summary>
            /// satellite set
            /// </summary>
            AADMS_STYPEMASK_SATELLITE       = 0x00200000,  
            /// <summary>
            /// mask for all set types
            /// </summary>
            AADMS_STYPEMASK_ALL             = 0x00FF0000     
        }



        /// <summary>
        /// Document Types
        /// </summary>
        public enum DocTypes
        {
            /// <summary>
            /// AADMS_ITYPE_NONE
            /// </summary>
            AADMS_ITYPE                 = 10,
            /// <summary>
            /// only view in new versions!
            /// </summary>
            AADMS_ITYPE_HISTORY         = 11,
            /// <summary>
            /// set is (one of) document set(s)
            /// </summary>
            AADMS_ITYPE_SET             = 12,
            /// <summary>
            /// redline set
            /// </summary>
            AADMS_ITYPE_REDLINE         = 13,
            /// <summary>
            /// document is logical Containe,r e.g. building
            /// </summary>
            AADMS_ITYPE_MODELER_BRP     = 14,
            /// <summary>
            /// document placeholder
            /// </summary>
            AADMS_ITYPE_ABSTRACT        = 15,
            /// <summary>
            /// document is an overlay document
            /// </summary>
            AADMS_ITYPE_OVERLAY         = 16,
            /// <summary>
            /// document is a satellite
            /// </summary>
            AADMS_ITYPE_SATELLITE       = 17,
            /// <summary>
            /// item has not been assigned an infotype yet
            /// </summary>
            AADMS_ITYPE_UNKNOWN         = 0,
        }


        /// <summary>
        /// Standard Dialog Box Button ID
        /// </summary>
        public enum DialogReturnCodes
        {
            /// <summary>
            /// Null
            /// </summary>
            IDNONE		= 0,
            /// <summary>
            /// OK button was selected. 
            /// </summary>
            IDOK		= 1,
            /// <summary>
            /// Cancel button was selected. 
            /// </summary>
            IDCANCEL	= 2,
            /// <summary>
            /// Abort button was selected.
            /// </summary>
            IDABORT		= 3,
            /// <summary>
            /// Retry button was selected. 
            /// </summary>
            IDRETRY		= 4,
            /// <summary>
            /// Ignore button was selected.
            /// </summary>
            IDIGNORE	= 5,
            /// <summary>
            /// Yes button was selected. 
            /// </summary>
            IDYES		= 6,
            /// <summary>
            /// No button was selected. 
            /// </summary>
            IDNO		= 7
        }
        #endregion


        #region "Delegate"

        /// <summary>
        /// aaApi_SendNotifyMessage delegate argument
        /// </summary>
        [Serializable, StructLayout(LayoutKind.Sequential, Pack = 8, CharSet = CharSet.Unicode)]
        public struct LPAANOTIFY
        {
            /// <summary>
            /// <see cref="DocumentNotifyMessageIDs"/>
            /// </summary>
            public UInt32 ulCode;
            /// <summary>
            /// <see cref="KNDocument.Parent"/>
            /// </summary>
            public Int32 lParentNo;
            /// <summary>
            /// DocumentID
            /// </summary>
            public Int32 lItemNo;
            /// <summary>
            /// unused
            /// </summary>
            public Int32 ulParam;
            /// <summary>
            /// unused
            /// </summary>
            public UInt32 ulParam2;
        }



        /// <summary>
        /// aaApi_GetDocumentIdsByGUIDs delegate
        /// </summary>
        [Serializable]
        public struct AaDocItem
        {
            /// <summary>
            /// Project ID
            /// </summary>
            public System.Int32 lProjectId;
            /// <summary>
            /// Document ID
            /// </summary>
            public System.Int32 lDocumentId;
        }

        #endregion

        #endregion
    }
}
