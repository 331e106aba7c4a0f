/*
 * Exposes the native ODMA client library idodmacl.dll to managed code. It provides named constants
 * and enums that mirror the integer values the native functions take and return, and a nested
 * class of P/Invoke declarations. A few managed wrappers turn native string pointers into managed
 * strings. The only multi-step flow is setConnectionInfo: it packs the license object into one
 * unmanaged block, passes that pointer to the native call and frees the block once the call
 * returns. No managed state is kept between calls.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace ODMAManagedArx
{
    /// <summary>
    /// Static-only holder: every member is a constant, a nested type or a static method, so it is
    /// never instantiated to be used.
    /// </summary>
    internal class odmaClient
    {
        /// <summary>
        /// Character capacities. The imports that fill a StringBuilder and take a separate size
        /// argument rely on that argument to know how many characters native code may write.
        /// </summary>
        public const int MAX_PATH = 255;
        /// <summary>
        /// Flag value, separate from the item codes below. It shares the value 16 with
        /// ODM_DOCVERSION_LATEST, which is harmless only because flags and item codes are passed in
        /// different parameters.
        /// </summary>
        public const int ODM_SILENT = 16;       /* No Progress Bar */
        /// <summary>
        /// Capacity for a document id buffer, the same number as MAX_PATH.
        /// </summary>
        public const int ODM_DOCID_MAX                  = 255;
        /// <summary>
        /// ODMA document-info item selectors, numbered 1 through 27 with no gaps. The int
        /// propertyType parameters of the GetInfo and SetInfo imports take plain ints, so any of
        /// these can be passed without a cast.
        /// </summary>
        public const int ODM_AUTHOR                     = 1;
        public const int ODM_NAME                       = 2;
        public const int ODM_TYPE                       = 3;
        public const int ODM_TITLETEXT                  = 4;
        public const int ODM_DMS_DEFINED                = 5;
        public const int ODM_CONTENTFORMAT              = 6;
        public const int ODM_ALTERNATE_RENDERINGS       = 7;
        public const int ODM_CHECKEDOUTBY               = 8;
        public const int ODM_CHECKOUTCOMMENT            = 9;
        public const int ODM_CHECKOUTDATE               = 10;
        public const int ODM_CREATEDBY                  = 11;
        public const int ODM_CREATEDDATE                = 12;
        public const int ODM_DOCID_LATEST               = 13;
        public const int ODM_DOCID_RELEASED             = 14;
        public const int ODM_DOCVERSION                 = 15;
        public const int ODM_DOCVERSION_LATEST          = 16;
        public const int ODM_DOCVERSION_RELEASED        = 17;
        public const int ODM_LOCATION                   = 18;
        public const int ODM_KEYWORDS                   = 19;
        public const int ODM_LASTCHECKINBY              = 20;
        public const int ODM_LASTCHECKINDATE            = 21;
        public const int ODM_MODIFYDATE                 = 22;
        public const int ODM_MODIFYDATE_LATEST          = 23;
        public const int ODM_MODIFYDATE_RELEASED        = 24;
        public const int ODM_OWNER                      = 25;
        public const int ODM_SUBJECT                    = 26;
        public const int ODM_TITLETEXT_RO               = 27;

        /// <summary>
        /// Fixed document-id numbers, kept as plain ints apart from the item codes.
        /// LAST_RESERVED_DOCUMENT_ID is the largest value in this group.
        /// </summary>
        public const int LAST_USED_TEMPLATEDOC_ID = 3;
        public const int LAST_PUBLISHED_DOC_ID = 4;
        public const int LAST_USED_FONT_DOC_ID = 5;
        public const int CURRENTDOCUMENT_ID = 6;
        public const int LAST_RESERVED_DOCUMENT_ID = 255;

        /// <summary>
        /// Handles managed memory addition without an unsafe block.
        /// </summary>
        /// <param name="ptr">Pointer to be modified.</param>
        /// <param name="offset">Offset to add.</param>
        /// <returns>Updated pointer with offset added.</returns>
        public static IntPtr IntPtrAdd(IntPtr ptr, int offset)
        {
            // Going through Int64 lets the same arithmetic serve 32-bit and 64-bit processes. In a
            // 32-bit process the IntPtr(long) constructor throws OverflowException if the sum does
            // not fit in 32 bits.
            long longPtr = ptr.ToInt64();
            return new IntPtr(longPtr + offset);
        }

        /// <summary>
        /// License information passed to the native client.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public class IMSLICENSEINFO
        {
            /// <summary>
            /// Managed input only. MarshalIMSLICENSEINFO does not marshal this class as a whole. It
            /// writes its own layout, which starts with a size field this class does not have and
            /// holds the Guid through a pointer instead of inline.
            /// </summary>
            public uint flags;
            public System.Guid imsUserId;
            /// <summary>
            /// Written to native memory as a 32-bit value, matching the uint base type of the enum.
            /// </summary>
            public IMSLICENSEINFOUserTokenType imsUserTokenType;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string imsUserToken;
        };

        /// <summary>
        /// Writes the license information into a single block of unmanaged memory.
        /// </summary>
        /// <returns>IntPtr to the IMSLICENSEINFO struct in memory</returns>
        public static IntPtr MarshalIMSLICENSEINFO(IMSLICENSEINFO imsLicInfo)
        {
            // A null license yields IntPtr.Zero. setConnectionInfo passes that zero pointer on and
            // then skips the free, because nothing was allocated.
            if (imsLicInfo == null)
                return IntPtr.Zero;

            // Sums the fixed header: size field, flags, Guid pointer, token type and token
            // pointer. The pointer widths follow the process. In a 64-bit process the header is
            // 4+4+8+4+8 = 28 bytes; in a 32-bit process it is 20 bytes.
            int size = 0;
            size += Marshal.SizeOf(typeof(System.UInt32));
            size += Marshal.SizeOf(typeof(System.UInt32));
            // The header holds a pointer to the Guid, not the 16 Guid bytes themselves. The Guid
            // is placed after the header in the same block.
            size += Marshal.SizeOf((IntPtr)0);                  //imsUserId
            size += Marshal.SizeOf(typeof(System.UInt32));
            size += Marshal.SizeOf((IntPtr)0);                  //imsUserToken

            // Records the header size before the variable data is added. This value is both the
            // first field written and the offset where the trailing data area begins.
            int totalSizeBlock = size;

            Guid tempGuid = imsLicInfo.imsUserId;
            // Adds the 16 bytes of the Guid to the trailing data area.
            size += Marshal.SizeOf(tempGuid);

            // The token is stored as UTF-16, two bytes per char, plus one zero char as terminator.
            // For the token "abc" this adds (3+1)*2 = 8 bytes. On 64-bit the whole block is then
            // 28+16+8 = 52 bytes.
            if (imsLicInfo.imsUserToken != null)
                size += (imsLicInfo.imsUserToken.Length + 1) * sizeof(char);  // Need an extra 1 for null terminator

            // One CoTaskMem allocation holds both the header and the data that its pointers refer
            // to. A single Marshal.FreeCoTaskMem on the returned pointer therefore releases
            // everything. The caller owns that block.
            IntPtr ptr = Marshal.AllocCoTaskMem(size);

            int i = 0;
            int secondBlock = totalSizeBlock;
            // Header offset 0 receives the header size, which is 28 in the 64-bit example. Each
            // field's offset comes only from the running sum of field sizes; no alignment padding
            // is inserted between them.
            Marshal.WriteInt32(IntPtrAdd(ptr, i), totalSizeBlock);
            i += Marshal.SizeOf(typeof(System.UInt32));
            // Offset 4 holds the flags. The uint is cast to int only so that WriteInt32 accepts
            // it; the bits are unchanged.
            Marshal.WriteInt32(IntPtrAdd(ptr, i), (int)imsLicInfo.flags);
            i += Marshal.SizeOf(typeof(System.UInt32));

            tempGuid = imsLicInfo.imsUserId;
            // The Guid is copied to the start of the data area, offset 28 on 64-bit. fDeleteOld is
            // false because the memory is freshly allocated and holds nothing to release.
            Marshal.StructureToPtr(imsLicInfo.imsUserId, IntPtrAdd(ptr, secondBlock), false);

            // Offset 8 receives the address of the Guid inside the same block. Advancing
            // secondBlock by 16 moves the data cursor to where the token goes, offset 44 on
            // 64-bit.
            Marshal.WriteIntPtr(IntPtrAdd(ptr, i), IntPtrAdd(ptr, secondBlock));
            secondBlock += Marshal.SizeOf(tempGuid);
            i += Marshal.SizeOf((IntPtr)0);

            // The token type sits right after the Guid pointer, at offset 16 on 64-bit.
            Marshal.WriteInt32(IntPtrAdd(ptr, i), (int)imsLicInfo.imsUserTokenType);
            i += Marshal.SizeOf(typeof(System.UInt32));

            if (imsLicInfo.imsUserToken != null)
            {
                // Copies the UTF-16 code units of the token to the data cursor. The count argument
                // is in chars, not bytes: "abc" copies 3 chars, which is 6 bytes, at offset 44.
                Marshal.Copy(imsLicInfo.imsUserToken.ToCharArray(), 0, IntPtrAdd(ptr, secondBlock), imsLicInfo.imsUserToken.Length);
                // Writes a two-byte zero right after the copied chars, at offset 44+6 = 50 in the
                // example, so native code can find the end of the string.
                Marshal.WriteInt16(IntPtrAdd(ptr, secondBlock + imsLicInfo.imsUserToken.Length * sizeof(char)), (short)'\0');
                // The last header field, at offset 20 on 64-bit, points at the token text inside
                // the block.
                Marshal.WriteIntPtr(IntPtrAdd(ptr, i), IntPtrAdd(ptr, secondBlock));

                secondBlock += imsLicInfo.imsUserToken.Length + 1; // Need an extra 1 for null terminator
            }
            else
            {
                // A null token is sent as a null pointer, and no data space was reserved for it.
                Marshal.WriteIntPtr(IntPtrAdd(ptr, i), IntPtr.Zero);
            }
            i += Marshal.SizeOf((IntPtr)0);
            return ptr;
        }

        /// <summary>
        /// Token types used by methods that accept/return a security token
        /// </summary>
        public enum IMSLICENSEINFOUserTokenType : uint
        {
            ImsUserTokenNone = 0,
            ImsUserTokenUnknown = 1,
            ImsUserTokenSTS = 2,
            ImsUserTokenOIDC = 3   // NOTE: Renamed to OIDC to reduce confusion with SAML1
        }

        /// <summary>
        /// Document open mode for documentOpen, documentSelectAndOpen, and documentsSelectAndOpen.
        /// Also used in citation attachment dialog.
        /// </summary>
        public enum DocumentOpenMode
        {
            /// <summary>
            /// Passed by ref in the open imports, so native code can replace the requested mode
            /// with the one it actually used.
            /// </summary>
            DOCUMENTOPEN_Default        = 0,
            DOCUMENTOPEN_ReadOnly       = 1,
            DOCUMENTOPEN_ReferenceCopy  = 2,
            DOCUMENTOPEN_ReadOrWrite    = 3,
        }

        /// <summary>
        /// Document type for documentOpen, documentSelectAndOpen, documentsSelectAndOpen.
        /// </summary>
        public enum DocumentType
        {
            /// <summary>
            /// Default and Current share the value 0, so the two names compare equal and cannot be
            /// told apart once converted.
            /// </summary>
            DOCUMENTTYPE_Default        = 0,
            DOCUMENTTYPE_Current        = 0,
            DOCUMENTTYPE_Reference      = 1,
            DOCUMENTTYPE_Block          = 2,
            DOCUMENTTYPE_Insert         = 3,
            DOCUMENTTYPE_Template       = 4,
        }

        /// <summary>
        /// Status codes of the native client. Values from -200 to -185 are specific failures, -1
        /// and -2 are generic failures, 0 is success, and positive values report outcomes such as
        /// cancel or save choices. When an import that returns uint yields -2, the uint reads
        /// 4294967294; an unchecked cast through int back to ErrorCodes restores ODMACL_Fail.
        /// </summary>
        public enum ErrorCodes
        {
            /// <summary>
            /// The specific failure codes run consecutively from -200 upward, one per value, ending
            /// at ODMACL_NotSelected = -185.
            /// </summary>
            ODMACL_RegisterFailed       = -200,
            ODMACL_OpenFailed           = -199,
            ODMACL_SelectFailed         = -198,
            ODMACL_CloseFailed          = -197,
            ODMACL_NotConnected         = -196,
            ODMACL_ProperyModificationFailed    = -195,
            ODMACL_AttributeRetrievalFailed     = -194,
            ODMACL_AttributeUpdateFailed        = -193,
            ODMACL_ReferenceAttachFailed        = -192,
            ODMACL_ReferenceDetachFailed        = -191,
            ODMACL_AccessDenied                 = -190,
            ODMACL_AlreadyOpened                = -189,
            ODMACL_DocumentNotOpened            = -188,
            ODMACL_NotEnoughMemory              = -187,
            ODMACL_NotFound                     = -186,
            ODMACL_NotSelected                  = -185,
            /// <summary>
            /// The generic failures are small negatives, kept apart from the specific range above.
            /// </summary>
            ODMACL_BadParameter         = -1,
            ODMACL_Fail                 = -2,
            ODMACL_Success              = 0,
            /// <summary>
            /// Positive codes are not failures. A check for success must compare with
            /// ODMACL_Success rather than test for a non-negative value, or Cancel (2) would pass.
            /// </summary>
            ODMACL_Cancel               = 2,
            ODMACL_ProcessInApp         = 3,
            ODMACL_DocumentSave         = 4,
            ODMACL_DocumentDiscard      = 5,
            ODMACL_DocumentUnchanged    = 6,
            ODMACL_RefsDoNotReload      = 7,
        }
        /// <summary>
        /// DMS-specific items of odmaDocumentGetInfo/odmaFolderGetInfo/odmaDocumentSetInfo (ODMGetDocInfo item codes).
        /// </summary>
        public enum ODMFUNCTIONODMGETINFO
        {
            /// <summary>
            /// Item codes from 0x10 upward lie outside the 1 to 27 range of the ODM_ constants, so
            /// they can share the same propertyType parameter without clashing.
            /// </summary>
            ODM_PW_NAME                 = 0x10,
            ODM_PW_DESCRIPTION_REVISION = 0x11,
            ODM_PW_MONIKER              = 0x12,
        }
        /// <summary>
        /// Document save options for documentSaveAs.
        /// </summary>
        public enum DocumentSaveAsType
        {
            /// <summary>
            /// Chooses whether odmaDocumentSaveAs may target an existing document, and if so
            /// whether it may overwrite it.
            /// </summary>
            DoNotUseExistingDocument            = 0,
            UseExistingDocumentAllowOverwrite   = 1,
            UseExistingDocumentNotAllowOverwrite= 2,
        }

        /// <summary>
        /// Severity decreases as the value falls: 0 is the most severe and -5 the least. Passed as
        /// the first argument of writeLogMessage.
        /// </summary>
        public enum LOGGER_SEVERITY
        {
            LOG_FATAL   = 0,
            LOG_ERROR   = -1,
            LOG_WARNING = -2,
            LOG_INFO    = -3,
            LOG_DEBUG   = -4,
            LOG_TRACE   = -5
        };

        public enum OdmaClientDocumentCloseType
        {
            /// <summary>
            /// Passed to documentUnlock to choose what happens to the document as the lock is
            /// released.
            /// </summary>
            None = 0,
            Free = 1,
            Checkin = 2,
            Checkin_PurgeLocalCopy = 3   // reserved for future Connect Edition
        }

        public enum OdmaReferenceType : int
        {
            /// <summary>
            /// None is -1 so that 0 can stay the value for a real attachment.
            /// </summary>
            REFERENCETYPE_None = -1,
            REFERENCETYPE_Attachment = 0,
            REFERENCETYPE_Overlay = 1,
            REFERENCETYPE_Image = 2,
            REFERENCETYPE_DWF_Underlay = 3,
            REFERENCETYPE_DGN_Underlay = 4,
            REFERENCETYPE_Datalink = 5,  // In Document Window, this references an object in another document (used to be called "Link")
            REFERENCETYPE_Sheet = 6,
        }

        public enum ReferenceResetType
        {
            REFERENCERESETTYPE_Unchanged = 0,   // refers to configuration settings for external references
            REFERENCERESETTYPE_All = 1    // as defined by configuration settings for external references
        }

        /// <summary>
        /// P/Invoke declarations for the native client library. Imports that take or fill text set
        /// CharSet.Unicode, so a string or StringBuilder crosses as UTF-16. Document handles are
        /// opaque IntPtr values that native code hands out and the caller passes back. With no
        /// MarshalAs attribute, each bool parameter or return crosses as a 4-byte Win32 BOOL.
        /// </summary>
        internal static class NativeMethods
		{
			/// <summary>
			/// Returns a raw uint status rather than ErrorCodes. Use the cast shown on ErrorCodes
			/// to read negative codes.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_initializeW")]
			public static extern uint initialize(IntPtr mainWindow, string applicationID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_uninitialize")]
			public static extern uint uninitialize();
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_isTheFirstInstance")]
			public static extern uint isTheFirstInstance();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_getInstallPathW")]
			public static extern ErrorCodes getInstallPath(StringBuilder applicationID);
			
			/// <summary>
			/// Fills path up to bufferSize characters, and may update pOpenMode through its ref.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentSelectAndOpenW")]
			public static extern uint documentSelectAndOpen(StringBuilder path, int bufferSize, ref DocumentOpenMode pOpenMode, DocumentType docType, string dialogTitle, string sFilter);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentSelectAndOpenExW")]
			public static extern uint documentSelectAndOpenEx(StringBuilder path, int bufferSize, ref DocumentOpenMode pOpenMode, DocumentType docType, string dialogTitle, uint flags, string sFilter);
			/// <summary>
			/// Unlike the single-select version, path here is a raw pointer to unmanaged memory
			/// that the caller provides. wDocumentsCount is passed by reference as a 16-bit value,
			/// so native code can both read it and write it back.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentsSelectAndOpenW")]
			public static extern uint documentsSelectAndOpen(IntPtr path, ref Int16 wDocumentsCount, ref DocumentOpenMode pOpenMode, DocumentType docType, string dialogTitle, string format);
			/// <summary>
			/// Returns ErrorCodes directly, so its result compares with the enum without a cast.
			/// silentMode is an int such as ODM_SILENT.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentOpenW")]
			public static extern ErrorCodes documentOpen(string documentID, StringBuilder path, int bufferSize, int silentMode, ref DocumentOpenMode openMode, DocumentType docType);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_currentDocumentSetIDW")]
			public static extern void currentDocumentSetID(IntPtr docID, string documentPath);
			/// <summary>
			/// No buffer length is passed for newDocumentOdmaId. The caller must create the
			/// StringBuilder with enough capacity in advance.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentSaveAsW")]
			public static extern uint odmaDocumentSaveAs(string documentOdmaId, StringBuilder newDocumentOdmaId, bool silent, DocumentSaveAsType type);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentClose")]
			public static extern uint documentClose(IntPtr docID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentMarkForClosing")]
			public static extern uint documentMarkForClosing(IntPtr docID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentFinishClosing")]
			public static extern uint documentFinishClosing();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_getDocumentPathByOdmaId")]
			public static extern uint getDocumentPathByOdmaId(string odmaId, StringBuilder path, int bufferSize);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentsCloseAll")]
			public static extern uint documentsCloseAll();
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_haveDocumentsToClose")]
			public static extern uint haveDocumentsToClose();
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentCloseSilent")]
			public static extern uint documentCloseSilent(IntPtr docID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSetModified")]
			public static extern uint documentSetModified(IntPtr docID, int modified);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentCanClose")]
			public static extern uint documentCanClose(IntPtr docID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentIsOpened")]
			public static extern uint documentIsOpened(IntPtr docID);
			/// <summary>
			/// Takes a textual document id rather than an IntPtr handle, like the other imports
			/// whose names start with odma.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentIsFromDmsW")]
			public static extern uint documentIsFromDms(string documentID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentProperties")]
			public static extern uint documentProperties(IntPtr docID);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentSave")]
			public static extern ErrorCodes documentSave(IntPtr docID, int bAllowPromptSaveAs, int bForceUpdateServerCopy, int bShowCommentDlg);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentGetIDAndPathW")]
			public static extern ErrorCodes documentGetIDAndPath(IntPtr docID, StringBuilder documentID, int idBufferSize, StringBuilder path, int pathBufferSize);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentDelete")]
			public static extern uint documentDelete(IntPtr docID);

			/// <summary>
			/// Functions that start with "special" address a document by its DocumentType slot
			/// rather than by a handle.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_specialDocumentCloseW")]
			public static extern uint specialDocumentClose(DocumentType documentType, string strFileName, bool bShowCommentDlg);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_specialDocumentDrop")]
			public static extern uint specialDocumentDrop(DocumentType documentType);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_specialDocumentGetDocIDAndPathW")]
			public static extern uint specialDocumentGetDocIDAndPath(DocumentType documentType, StringBuilder documentID, int IDBufferSize, StringBuilder path, int pathBufferSize);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_specialDocumentGetFullPathW")]
			public static extern uint specialDocumentGetFullPath(DocumentType documentType, StringBuilder path, int pathBufferSize);
			/// <summary>
			/// Returns a 4-byte BOOL; the folder id is written into folderODMAID, which is limited
			/// to lBufferSize characters.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaGetFolderODMAIDW")]
			public static extern bool odmaGetFolderODMAID(int lFolderId, StringBuilder folderODMAID, int lBufferSize);
			/// <summary>
			/// Returns void, so no status comes back. The only result is whatever text native code
			/// writes into propertyValue.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_specialDocumentGetInfoW")]
			public static extern void specialDocumentGetInfo(DocumentType documentType, int propertyType, StringBuilder propertyValue, int bufferSize);

			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_messageBoxW")]
			public static extern uint messageBox(string text, int style);

			/// <summary>
			/// Pass an item code such as ODM_AUTHOR as propertyType. bufferSize should equal the
			/// capacity of propertyValue.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentGetInfoW")]
			public static extern ErrorCodes documentGetInfo(IntPtr docID, int propertyType, StringBuilder propertyValue, int bufferSize);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentGetInfoW")]
			public static extern ErrorCodes odmaDocumentGetInfo(string docOdmaID, int propertyType, StringBuilder propertyValue, int bufferSize);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentLockW")]
			public static extern ErrorCodes odmaDocumentLock(string docOdmaID, int flags);
			/// <summary>
			/// Same item codes as documentGetInfo. The value goes in as an input string.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentSetInfoW")]
			public static extern uint documentSetInfo(IntPtr docID, int propertyType, string propertyValue);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentSetInfoW")]
			public static extern void odmaDocumentSetInfo(string docOdmaID, int propertyType, string propertyValue);


			/// <summary>
			/// The model ids are Int64 here but int in documentReferenceAttach and
			/// odmaDocumentReferenceAttach. A value must fit in 32 bits to pass through those two
			/// imports.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceAttachSelectedW")]
			public static extern uint documentReferenceAttachSelected(
				IntPtr docID, UInt64 ui64RefElemId, OdmaReferenceType attachmentType, string strFileName, Int64 mastermodelId, Int64 modelid);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceAttachCopy")]
			public static extern uint documentReferenceAttachCopy(IntPtr docID, UInt64 ui64ExistingRefElemId, UInt64 ui64NewRefElemId, Int64 mastemodelid, Int64 modelid);
			
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceDetachW")]
			public static extern uint documentReferenceDetach(IntPtr docID, string referencePath, UInt64 ui64RefElemId);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceReAttachW")]
			public static extern uint documentReferenceReAttach(IntPtr docID, string referencePath, UInt64 ui64RefElemId);
			
			/// <summary>
			/// Each of the four trailing bools is marshaled as a 4-byte BOOL. referencePath is
			/// filled up to referencePathLength characters, and ptr crosses as an opaque pointer.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceOpenW")]
			public static extern uint documentReferenceOpen(
				IntPtr docID,
				string sourceReferencePath,
				StringBuilder referencePath, int referencePathLength,
				UInt64 ui64RefElemId,
				IntPtr ptr,
				int depth,
				OdmaReferenceType attachmentType,
				bool openNonSelectedReferences,
				bool allowReloadReferences,
				bool donotFetchReferences,
				bool noProgressBarOnFetch);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceIsOpenedW")]
			public static extern uint documentReferenceIsOpened(IntPtr docID, string referencePath);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceCloseW")]
			public static extern uint documentReferenceClose(IntPtr docID, string referencePath);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferenceCloseAll")]
			public static extern uint documentReferenceCloseAll(IntPtr docID);


			/// <summary>
			/// localCopies is a plain int flag. The result id is written into documentOdmaID,
			/// limited to documentOdmaIDLength characters.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceFindW")]
			public static extern uint documentReferenceFind(IntPtr docID, string referencePath, UInt64 ui64RefElemId, int localCopies, StringBuilder documentOdmaID, int documentOdmaIDLength);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceGetFullPathW")]
			public static extern uint documentReferenceGetFullPath(IntPtr docID, UInt64 ui64RefElemId, string referencePath, StringBuilder referenceFullPath, int referenceFullPathLength);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceGetODMAIDW")]
			public static extern uint documentReferenceGetODMAID(IntPtr docID, UInt64 ui64RefElemId, string referencePath, StringBuilder referenceODMAID, int referenceODMAIDLength);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentReferencesReset")]
			public static extern uint documentReferencesReset(IntPtr docID, ReferenceResetType resetType);


			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentUpdateAttributesW")]
			public static extern uint documentUpdateAttributes(IntPtr docID, string mappingName);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentRefreshAttributesW")]
			public static extern uint documentRefreshAttributes(IntPtr docID, string mappingName);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentMustUpdateAttributesOnOpenW")]
			public static extern uint documentMustUpdateAttributesOnOpen(IntPtr docID, string mappingName);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentGetAttributeW")]
			public static extern uint documentGetAttribute(IntPtr docID, string mappingName, string attributeClass, string attributeName, StringBuilder attributeBuffer, int attributeBufferLen, int hierarchyOffset);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentSetAttributeW")]
			public static extern uint documentSetAttribute(IntPtr docID, string mappingName, string attributeClass, string attributeName, string attributeValue, int updateNow);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentStopPollingForSet")]
			public static extern uint documentStopPollingForSet(IntPtr docID);

			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_bufferFree")]
			public static extern uint bufferFree(ref byte[] bufferToFree);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_IsSameFileW")]
			public static extern uint IsSameFile(string file1, string file2);
			/// <summary>
			/// The license argument must be a block in the layout built by MarshalIMSLICENSEINFO,
			/// or IntPtr.Zero. Callers outside this class use the setConnectionInfo wrapper, which
			/// builds and frees that block.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_setConnectionInfo")]
			public static extern uint unsafe_setConnectionInfo(string datasource, string userName, string password, IntPtr imsLicInfo);
			
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_SetReferencePathMode")]
			public static extern uint SetReferencePathMode(int referencePathMode);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_writeLogMessageW")]
			public static extern uint writeLogMessage(LOGGER_SEVERITY messageType, string message);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_isDocumentReferenceSelectedW")]
			public static extern uint isDocumentReferenceSelected(IntPtr docID, string referenceOdmaID);

			/// <summary>
			/// bReadOnly crosses by reference as a 4-byte BOOL, so native code can report a value
			/// back through it.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_OpenReferenceAsNewDocumentW")]
			public static extern uint OpenReferenceAsNewDocument(
				IntPtr masterDocID,
				UInt64 refElemId,
				string referencePath,
				ref bool bReadOnly);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_OpenReferenceForEditW")]
			public static extern uint OpenReferenceForEdit(IntPtr docID, UInt64 refElemId, string strRefFileName);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_CloseReferenceForEdit")]
			public static extern uint CloseReferenceForEdit(IntPtr docID);

			/// <summary>
			/// Returns ErrorCodes. As with the other imports that take no length, docOdmaID must be
			/// created with capacity in advance.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_NewDocumentW")]
			public static extern ErrorCodes NewDocument(
					StringBuilder docOdmaID,
					UInt32 flags,
					string format,
					string location);
			/// <summary>
			/// Takes a textual odmaID for the reference, while the documentReferenceAttachSelected
			/// variant takes a file name.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentReferenceAttachW")]
			public static extern uint documentReferenceAttach(
				IntPtr docID,
				string odmaID,
				UInt64 ui64RefElemId,
				OdmaReferenceType attachmentType,
				int masterModelId,
				int modelId);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentReferenceAttachW")]
			public static extern uint odmaDocumentReferenceAttach(
			string masterOdmaID,
			string referenceOdmaID,
			UInt64 ui64RefElemId,
			OdmaReferenceType attachmentType,
			int masterModelId,
			int modelId);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_RemoveWM_Quit")]
			public static extern void RemoveWM_Quit();
			/// <summary>
			/// silent crosses as a 4-byte BOOL.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentCloseW")]
			public static extern uint odmaDocumentClose(string documentOdmaId, bool silent);

			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaFolderGetInfoW")]
			public static extern ErrorCodes odmaFolderGetInfo(string folderOdmaId, int propertyType, StringBuilder propertyValue, int bufferSize);
			/// <summary>
			/// dwFlags is passed by reference, so native code can read it and return a value in it.
			/// No length is passed for folderOdmaId.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaSelectFolderW")]
			public static extern uint odmaSelectFolder(StringBuilder folderOdmaId, ref uint dwFlags);

			/// <summary>
			/// No length is passed for documentOdmaId, so the builder must already have capacity
			/// for the result.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaFindDocumentInFolderW")]
			public static extern uint odmaFindDocumentInFolder(int lFolderId, string documentFileName, StringBuilder documentOdmaId);
			
			/// <summary>
			/// Returns a pointer to a UTF-16 string rather than a StringBuilder. The public wrapper
			/// GetLocale copies it into a managed string.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetLocaleW")]
			public static extern IntPtr unsafe_GetLocale();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetAppDataFolderW")]
			public static extern IntPtr unsafe_GetAppDataFolder();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_isLoggedIn")]
			public static extern bool isLoggedIn();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_PushCurrentDocument")]
			public static extern void PushCurrentDocument();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_PopCurrentDocument")]
			public static extern void PopCurrentDocument();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetDmsEnabled")]
			public static extern bool GetDmsEnabled();
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetWinCultureCodeW")]
			public static extern IntPtr unsafe_GetWinCultureCode();
			/// <summary>
			/// Private to NativeMethods, so code outside this nested class cannot call it directly.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_Free")]
			private static extern bool unsafe_Free(IntPtr pMemoryBlock);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_Login")]
			public static extern ErrorCodes Login();

			/// <summary>
			/// Paired with documentUnlock, which also takes the close type that decides the
			/// document's fate on release.
			/// </summary>
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentLock")]
			public static extern ErrorCodes documentLock(IntPtr docID, int flags);
			[DllImport("idodmacl.dll", EntryPoint = "odmaClient_documentUnlock")]
			public static extern ErrorCodes documentUnlock(IntPtr docID, OdmaClientDocumentCloseType type, int flags);
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentUpdateLocalCopy")]
			public static extern ErrorCodes DocumentUpdateLocalCopy(string documentOdmaId, StringBuilder fileName, bool updateReferences);

			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_RecordFeatureCommandUsage")]
			public static extern void RecordFeatureCommandUsage(string featureCommandName);

			/// <summary>
			/// Returns a 4-byte BOOL. Because no length is passed, odmaId must be pre-sized by the
			/// caller.
			/// </summary>
			[DllImport("idodmacl.dll", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetOdmaIdByLocalPath")]
			public static extern bool GetOdmaIdByLocalPath(string path, StringBuilder odmaId);
		}

		/// <summary>
		/// Gets the current Windows culture code
		/// </summary>
		public static string GetWinCultureCode()
        {
            // Marshal.PtrToStringUni reads UTF-16 chars up to the first zero char and copies them
            // into a new managed string. A zero pointer yields null rather than an exception.
            return Marshal.PtrToStringUni(NativeMethods.unsafe_GetWinCultureCode());
        }

        /// <summary>
        /// Gets the users preferred/default locale set in ProjectWise.
        /// </summary>
        public static string GetLocale()
        {
            // Same pointer-to-string conversion as GetWinCultureCode, so a zero pointer from
            // native code returns null.
            return Marshal.PtrToStringUni(NativeMethods.unsafe_GetLocale());
        }

        /// <summary>
        /// Returns the common application data folder.
        /// </summary>
        public static string GetAppDataFolder()
        {
            // Same conversion again. Callers should allow for a null result.
            return Marshal.PtrToStringUni(NativeMethods.unsafe_GetAppDataFolder());
        }

        /// <summary>
        /// Sets connection information used in odmaClient calls.
        /// </summary>
        public static uint setConnectionInfo(string datasource, string userName, string password, IMSLICENSEINFO imsLicInfo = null)
        {
            // Builds the license block before the call, or gets IntPtr.Zero when imsLicInfo is
            // null or omitted.
            IntPtr ptImsLicInfo = MarshalIMSLICENSEINFO(imsLicInfo);

            // The native call receives the pointer while the block is still allocated. The block
            // stays valid only for the duration of this call.
            uint retVal = NativeMethods.unsafe_setConnectionInfo(datasource, userName, password, ptImsLicInfo);
            // Frees the block right after the call, whatever status came back. The zero check
            // skips the free when no license was supplied. The status is returned unchanged as a
            // uint.
            if(ptImsLicInfo != IntPtr.Zero)
                Marshal.FreeCoTaskMem(ptImsLicInfo);

            return retVal;
        }
    }
}
