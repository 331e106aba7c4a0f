/*
 * Declares the DMS client entry points as P/Invoke imports, together with the two field structs
 * and the mask constants the API members fill. Strings cross as raw char* rather than marshalled
 * strings, so callers pin them with fixed for the length of the call. GUIDs, ids and outputs are
 * passed by pointer. The shown callers treat a zero int return as failure and hand void* returns
 * to buffer wrappers or free them. The free routine, aaApi_Free, comes from the separate "dmsgen"
 * library rather than DmsCli.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace ProjectWise
{
    /// <summary>
    /// The DMS client functions behind the API members whose bodies were native (declared in Module1.cs with the
    /// library name lost): sign-in, ids and GUIDs, project and document buffers, document transfer and change.
    /// </summary>
    internal unsafe partial class NativeMethods
    {
        /// <summary>Project fields for create, modify and select (mask: which fields are set).</summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        internal struct AADMSPROJGUIDTITEM
        {
            /// <summary>
            /// Field order and types fix the sequential layout handed to the client; reordering or
            /// retyping any field moves the offsets the client reads.
            /// </summary>
            internal uint ulFlags;
            internal Guid guidProject;
            internal Guid guidParent;
            internal int lStorageId;
            internal int lManagerId;
            internal int lTypeId;
            internal int lWorkflowId;
            internal int lEnvironmentId;
            internal int lManagerType;
            /// <summary>
            /// The name and description pointers are borrowed from fixed blocks in the callers and
            /// are valid only while those blocks run.
            /// </summary>
            internal char* lptstrName;
            internal char* lptstrDesc;
        }

        /// <summary>
        /// Each PROJ_PROP bit is distinct, so masks combine with |: name, type and storage give
        /// 0x15. PROJ_SELECT_RECURSIVE is set only by the project select, never by create or
        /// modify.
        /// </summary>
        internal const uint PROJ_PROP_NAME = 0x1, PROJ_PROP_DESC = 0x2, PROJ_PROP_STORAGE = 0x4, PROJ_PROP_MANAGER = 0x8,
            PROJ_PROP_TYPE = 0x10, PROJ_PROP_WORKFLOW = 0x20, PROJ_PROP_ENV = 0x40, PROJ_PROP_MGRTYPE = 0x80,
            PROJ_PROP_GUID = 0x100, PROJ_PROP_PARENT = 0x200, PROJ_SELECT_RECURSIVE = 0x1000;

        /// <summary>Document fields for modify (mask: which fields are set).</summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        internal struct AADOC_PARAM
        {
            /// <summary>
            /// ulMask holds DOC_PARAM bits for the fields that carry a value; the same layout rule
            /// applies, and bIsShareable is an int holding 0 or 1.
            /// </summary>
            internal uint ulMask;
            internal Guid guidDocument;
            internal char* lpctstrName;
            internal char* lpctstrDesc;
            internal char* lpctstrFileName;
            internal char* lpctstrMimeType;
            internal char* lpctstrRevision;
            internal char* lpctstrVersion;
            internal int lFileType;
            internal int lItemType;
            internal int lApplicationId;
            internal int lDepartmentId;
            internal int lWorkspaceProfileId;
            internal int bIsShareable;
        }

        /// <summary>
        /// Twelve single-bit values, one per settable field; Modify ORs in only those for the
        /// arguments it was given.
        /// </summary>
        internal const uint DOC_PARAM_NAME = 0x1, DOC_PARAM_DESC = 0x2, DOC_PARAM_FILENAME = 0x4, DOC_PARAM_MIMETYPE = 0x8,
            DOC_PARAM_REVISION = 0x10, DOC_PARAM_VERSION = 0x20, DOC_PARAM_FILETYPE = 0x40, DOC_PARAM_ITEMTYPE = 0x80,
            DOC_PARAM_APPLICATION = 0x100, DOC_PARAM_DEPARTMENT = 0x200, DOC_PARAM_WSPACEPROFILE = 0x400, DOC_PARAM_SHAREABLE = 0x800;

        /// <summary>
        /// Login and AdminLogin return zero on failure, as their callers check; both callers pass
        /// null for the working-folder argument.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_Login", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_Login(int lDataSourceId, char* wsUserName, char* wsPassword, char* wsDataSourceName, char* wsWorkingDir);

        [DllImport(DmsCli, EntryPoint = "aaApi_AdminLogin", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_AdminLogin(int lDataSourceId, char* wsUserName, char* wsPassword, char* wsWorkingDir);

        /// <summary>
        /// Error.SetLast casts its ErrorCode to the int this takes.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_SetLastError", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_SetLastError(int nMMSErrorCode, char* wsErrorMessage, char* wsErrorDetail);

        /// <summary>
        /// The four id and GUID converters take a count and two arrays of that length, reading one
        /// and writing the other position by position. Callers pin both arrays and skip the call
        /// when the count is zero.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GetProjectGUIDsByIds"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetProjectGUIDsByIds(int count, int* pProjectIds, Guid* pGUIDs);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetProjectIdsByGUIDs"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetProjectIdsByGUIDs(int count, Guid* pGUIDs, int* pProjectIds);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetDocumentGUIDsByIds"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetDocumentGUIDsByIds(int count, DocItem* pDocIDs, Guid* pGUIDs);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetDocumentIdsByGUIDs"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetDocumentIdsByGUIDs(int count, Guid* pGUIDs, DocItem* pDocIDs);

        /// <summary>
        /// These return a native data-buffer pointer rather than a status; the Project and Document
        /// Buffer classes pass it to their base.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDSelectProjectDataBuffer"), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_GUIDSelectProjectDataBuffer(Guid* pProjectGuid);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDSelectProjectDataBufferByStruct"), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_GUIDSelectProjectDataBufferByStruct(Guid* pProjectGuid, AADMSPROJGUIDTITEM* pProjectInfo);

        /// <summary>
        /// Writes two GUIDs through its output pointers; Projects.Create keeps only the first.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDCreateProject2"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDCreateProject2(AADMSPROJGUIDTITEM* pProjectInfo, Guid* pNewProjectGuid, Guid* pNewPropertyGuid);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDModifyProject2"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDModifyProject2(AADMSPROJGUIDTITEM* pProjectAttr);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDSelectDocumentDataBuffer"), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_GUIDSelectDocumentDataBuffer(Guid* pDocGuid);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDSelectDocumentDataBufferByNameProp", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_GUIDSelectDocumentDataBufferByNameProp(Guid* pProjectGuid, char* wPropertyName, char* wPropertyValue, char* wPropertyValue2, char* wPropertyValue3);

        /// <summary>
        /// Both fetch forms return the local file name through a void**, which DownloadInternal
        /// frees with aaApi_Free; only the Ext3 form also returns a check-out list pointer.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_FetchDocumentFromServerExt3", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_FetchDocumentFromServerExt3(uint pCurDatasource, int lOperation, int lChecklistId, int lSecurity, char* wsFullFilenameToFetch, char* wsDestinationFolder, char* wsLocalFilename, int lVersionFlags, void** wsResultFilename, void** lCIdLink);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDFetchDocumentFromServerExt", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDFetchDocumentFromServerExt(uint pCurDatasource, Guid* guidToFetch, int lOperation, char* wsDestinationFolder, char* wsLocalFilename, int lVersionFlags, void** wsResultFilename);

        /// <summary>
        /// Eighteen parameters that Documents.Create fills positionally, so adding or reordering
        /// one here shifts every later value.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDCreateDocument", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDCreateDocument(Guid* pDocGuid, Guid* pProjectGuid, int lSecurity, int lState, int lCategory, int lBase, int lLocked, int bPropagateAccess, char* wsDmsFileFullPath, char* wsDisclaimerName, char* wsUIName, char* wsDescription, char* wsLocalFilename, int bNoCheckout, uint nCloakMask, char* wsLocalFilePath, int lChecklistId, int* lDsoId);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDDeleteDocument"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDDeleteDocument(uint dataSourceHandle, Guid* pDocGuid);

        /// <summary>
        /// newDocGuid is used in both directions: MoveRename sends a GUID or Guid.Empty and reads
        /// the result back from the same pointer.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDMoveDocument2", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDMoveDocument2(Guid* srcDocGuid, Guid* destFolderGuid, Guid* newDocGuid, char* wsDestDocName, char* wsDestFolderName, char* wsDestFilename, char* wsDestFilePath, uint lFlags);

        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDChangeDocumentFile", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDChangeDocumentFile(Guid* pDocGuid, char* wsNewDocFullPath);

        /// <summary>
        /// pNewGuid receives the new version's GUID, which NewVersion returns and then labels.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDNewDocumentVersion", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GUIDNewDocumentVersion(uint aaDmsDsoHandle, Guid* pDocGuid, char* wsChkinFilename, char* wsChkoutFilename, Guid* pNewGuid);

        /// <summary>
        /// Takes the whole AADOC_PARAM by pointer; its strings travel as char* fields inside the
        /// struct.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_ModifyDocument2"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_ModifyDocument2(AADOC_PARAM* pDocumentInfo);

        /// <summary>
        /// The moniker functions return string arrays through char*** outputs, with the count
        /// passed in or returned through a pointer.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GetDocumentMonikersByGuids"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetDocumentMonikersByGuids(int count, Guid* pDocGuids, void** pDocMonikers);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetProjectMonikersByGuids"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetProjectMonikersByGuids(int count, Guid* pProjectGuids, void** pProjectMonikers);

        [DllImport(DmsCli, EntryPoint = "aaApi_MonikersToStrings"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_MonikersToStrings(int count, void** aaMonikerArray, char*** targetStringArray, uint flags);

        [DllImport(DmsCli, EntryPoint = "aaApi_ExpandMoniker"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_ExpandMoniker(void* aaMoniker, char*** targetStringArray, uint* pStringCount, uint pathOptions);

        /// <summary>
        /// The reference and model selects return buffers, while the model delete and modify return
        /// zero on failure.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_SelectReferenceInformation2"), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_SelectReferenceInformation2(ulong aaDSOHandle, Guid* guid, int propertyId, Guid* newGuid, int newPropertyId, int newPropertyValue, int refModelId, int refToDataSourceId);

        [DllImport(DmsCli, EntryPoint = "aaApi_SelectModelInformation"), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_SelectModelInformation(Guid* guid, int modelId);

        [DllImport(DmsCli, EntryPoint = "aaApi_DeleteModelInformation2"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_DeleteModelInformation2(Guid* guid, int modelId);

        [DllImport(DmsCli, EntryPoint = "aaApi_ModifyModelInformation2", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_ModifyModelInformation2(Guid* guid, int modelId, char* value, char* viewfile, int flags);

        [DllImport(DmsCli, EntryPoint = "aaApi_SqlSelectDataBuffer", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_SqlSelectDataBuffer(char* lpwSQLStatement, void* pParamStruct);

        /// <summary>
        /// Returns a row count that GetConnectAssociation tests for &gt; 0 before reading row 0
        /// with aaApi_GetProjectPropertyStringProperty.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_SelectProjectProperty"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_SelectProjectProperty(Guid* pProjectGuid, Guid* pPropertyGuid, int lProjectPropertyId);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetProjectPropertyStringProperty"), SuppressUnmanagedCodeSecurity]
        internal static extern char* aaApi_GetProjectPropertyStringProperty(int lProjectKey, int lProjectPropertyId);

        /// <summary>
        /// Returns a char* that IssueLoginToken copies; a null return is treated as failure.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GetUserPassword", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern char* aaApi_GetUserPassword(char* wsUserName);

        /// <summary>
        /// The additional-info GUID pointer may be null, as CreateAuditTrailRecord sends when no
        /// GUID is given.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_CreateAuditTrailRecordByGUID", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_CreateAuditTrailRecordByGUID(int lObjectTypeId, Guid* guidObject, int lObjectAction, char* wsObjectName, int nObjectVersion, int lChecklistId, char* wsCallingApp, Guid* guidAdditionalInfo);

        [DllImport(DmsCli, EntryPoint = "aaApi_FindItemsToBuffer"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_FindItemsToBuffer(void* SearchDescriptor, void* hCriteriaDataBuffer, int* pItemCount, void** pResultsPtr);

        [DllImport(DmsCli, EntryPoint = "aaApi_SQueryCriDataBufferAddCriterion", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_SQueryCriDataBufferAddCriterion(void* pCSIEvalString, int lParenthesisLeft, int lPropertyId, Guid* pGuid, char* wsValue, int lOperand, int lParenthesisRight, int lConjunction, char* wDocType);

        /// <summary>
        /// Imported from "dmsgen" rather than DmsCli; DownloadInternal uses it for the fetched file
        /// name.
        /// </summary>
        [DllImport("dmsgen", EntryPoint = "aaApi_Free"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_Free(void* buffer);
    }
}

namespace ProjectWise
{
    internal unsafe partial class NativeMethods
    {
        /// <summary>
        /// A second partial block of the same class adds link-data selection, SQL execution and
        /// string-to-moniker conversion imports.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GUIDSelectLinkDataDataBuffer", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern void* aaApi_GUIDSelectLinkDataDataBuffer(int lEnvId, int lConn, Guid* pObjectGuid, int lInfoType, int lCategory, char* wsCriteria, int* lSelectColumns, int lSelectColumnsCount, uint bBufferHasColumnHeaders);

        [DllImport(DmsCli, EntryPoint = "aaApi_ExecuteSqlStatement", CharSet = CharSet.Unicode), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_ExecuteSqlStatement(char* lpSQLStatement);

        [DllImport(DmsCli, EntryPoint = "aaApi_StringsToMonikers"), SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_StringsToMonikers(int count, void** aaMonikerArray, char** sourceStringArray, uint flags);
    }
}
