/*
 * Converts between item GUIDs and the path-like moniker strings used for documents and projects,
 * and looks up existence, version counts, numeric ids, local file names and the working directory.
 * Each method is static and forwards to NativeMethods, passing single-element arrays with a count
 * of 1 so the batch-style native calls handle one item. GetPath and GetGuid are inverse directions
 * and use the same RESOURCE_LOCATION | VISUAL flags. The buffers GetPath receives are copied into
 * managed strings before being passed to NativeMethods.Free.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SessionFileMgr
{
    /// <summary>
    /// ComVisible(false) keeps this helper out of the COM surface, while the command classes in the
    /// same assembly are marked ComVisible(true).
    /// </summary>
    [ComVisibleAttribute(false)]
    class aaApi
    {
        const int AADMS_ITYPE = 10;
        const int AADMS_PAR = 100;
        /// <summary>
        /// Setting identifier passed to GetUserStringSetting by GetWorkingDirectory.
        /// </summary>
        const int AADMS_PAR_WRK_WORKING_DIRECTORY = 171;
        const int AADMS_PROJECT_TYPE_NORMAL = 0;

        #region ~~~aaICommand reference~~~

        // DOC_PROP enum reference
        public enum DOC_PROP : uint
        {
            /// <summary>
            /// Values are explicit and not contiguous (17, 34, 42, 43 and 55 are absent), so each
            /// member keeps a fixed number regardless of its position in the list.
            /// </summary>
            ID = 1,
            VERSIONNO = 2,
            PROPOSALNO = 3,
            CREATORID = 4,
            UPDATERID = 5,
            USERID = 6,
            SIZE = 7,
            FILETYPE = 8,
            ITEMTYPE = 9,
            STORAGEID = 10,
            SETID = 11,
            SETTYPE = 12,
            WORKFLOWID = 13,
            STATEID = 14,
            APPLICATIONID = 15,
            DEPARTMENTID = 16,
            ORIGINALNO = 18,
            IS_OUT_TO_ME = 19,
            NAME = 20,
            FILENAME = 21,
            DESC = 22,
            VERSION = 23,
            CREATE_TIME = 24,
            UPDATE_TIME = 25,
            DMSSTATUS = 26,
            DMSDATE = 27,
            NODE = 28,
            PROJECTID = 29,
            ACCESS = 30,
            IS_LOGICALSET_MASTER = 31,
            IS_REDLINE_MASTER = 32,
            IS_REF_MASTER = 33,
            HAS_FINAL_STATUS = 35,
            MANAGER = 36,
            FILE_UPDATER = 37,
            LAST_RT_LOCKER = 38,
            ITEM_FLAGS = 39,
            FILE_UPDATE_TIME = 40,
            LAST_RT_LOCK_TIME = 41,
            MGRTYPE = 44,
            IS_URL = 45,
            URL_NAME = 46,
            DOCGUID = 47,
            PROJGUID = 48,
            ORIGGUID = 49,
            WSPACEPROFID = 50,
            IS_3D_FILE = 51,
            IS_2D_FILE = 52,
            FILE_REVISION = 53,
            OVERLAPS = 54,
            MIMETYPE = 56
        }

        // Monikers flag enum reference
        public enum AAMONIKERF : uint
        {
            RESOURCE_USERSETTING = 0,

            RESOURCE_LOCATION = 0x1,
            RESOURCE_NAME = 0x2,
            RESOURCE_DESCRIPTION = 0x4,
            /// <summary>
            /// RESOURCE_MASK is the three resource bits together: 0x1 | 0x2 | 0x4 = 0x7.
            /// </summary>
            RESOURCE_MASK = 0x7,

            DONT_VALIDATE = 0x8,
            VISUAL = 0x10,
            USE_EXISTING_LOGIN = 0x20,

            FORCE_NAMES = 0x40,
            FORCE_DESCRIPTIONS = 0x80,
            /// <summary>
            /// FORCE_MASK combines FORCE_NAMES and FORCE_DESCRIPTIONS: 0x40 | 0x80 = 0xc0.
            /// </summary>
            FORCE_MASK = 0xc0,
            MASK_VALID = 0xffffff
        }//AAMONIKERF

        /// <summary>
        /// Arrays of this struct are passed to GetDocumentGUIDsByIds and GetDocumentIdsByGUIDs; a
        /// C# struct is laid out sequentially by default, so the field order project id then
        /// document id is part of what the native side reads.
        /// </summary>
        public struct AADOC_ITEM
        {
            public int lProjectId;
            public int lDocumentId;
        }

        public const int AAIMAGELIST_SMALL = 0;
        public const int AAIMAGELIST_LARGE = 1;
        public const int AAIMAGELIST_STATE = 2;

        public const int AAIMAGE_NO_ICON = -1;
        public const int AAIMAGE_DOC_ITEM = -2;
        public const int AAIMAGE_SET_ITEM = -3;
        public const int AAIMAGE_SET_ITEM_HIERARCHY = -4;
        public const int AAIMAGE_WRITE_ITEM = -5;
        public const int AAIMAGE_READ_ITEM = -6;
        public const int AAIMAGE_OUT_BY_ME_ITEM = -7;
        public const int AAIMAGE_OUT_BY_ANOTHER_ITEM = -8;
        public const int AAIMAGE_PROJECT_ITEM = -9;
        public const int AAIMAGE_WORKFLOW_ITEM = -10;
        public const int AAIMAGE_CLOSED_FOLDER_ITEM = -11;
        public const int AAIMAGE_STATE_ITEM = -12;
        public const int AAIMAGE_EMPTY_ITEM = -13;
        public const int AAIMAGE_CHECKMARK_ITEM = -14;
        public const int AAIMAGE_SETTINGS_ITEM = -15;
        public const int AAIMAGE_PASSWORD_ITEM = -16;
        public const int AAIMAGE_ACCESS_LIST_ITEM = -17;
        public const int AAIMAGE_WORKDIR_ITEM = -18;
        public const int AAIMAGE_READ_GROUP_ITEM = -19;
        public const int AAIMAGE_WRITE_GROUP_ITEM = -20;
        public const int AAIMAGE_READ_USER_ITEM = -21;
        public const int AAIMAGE_WRITE_USER_ITEM = -22;
        public const int AAIMAGE_WORKSPACE_ITEM = -23;
        public const int AAIMAGE_USERLIST_ITEM = -24;
        public const int AAIMAGE_GROUP_ITEM = -25;
        public const int AAIMAGE_USER_ITEM = -26;
        public const int AAIMAGE_INTERNAL_TABLE_ITEM = -27;
        public const int AAIMAGE_EXTAERNAL_TABLE_ITEM = -28;
        public const int AAIMAGE_COLUMN_ITEM = -29;
        public const int AAIMAGE_UNIQUE_COLUMN_ITEM = -30;
        public const int AAIMAGE_APPLICATION_ITEM = -31;
        public const int AAIMAGE_DEPARTMENT_ITEM = -32;
        public const int AAIMAGE_STORAGE_ITEM = -33;
        public const int AAIMAGE_DATABASES_ITEM = -34;
        public const int AAIMAGE_DATASOURCE_ITEM = -35;
        public const int AAIMAGE_OPENED_DATASOURCE_ITEM = -36;
        public const int AAIMAGE_OPENED_FOLDER_ITEM = -37;
        public const int AAIMAGE_EXCEPT_FOLDER_ITEM = -38;
        public const int AAIMAGE_NO_APPLICATION_ITEM = -39;
        public const int AAIMAGE_NO_DOCUMENT_ITEM = -40;
        public const int AAIMAGE_REDLINE_ITEM = -41;
        public const int AAIMAGE_BRIEFCASE_ITEM = -43;
        public const int AAIMAGE_OPEN_BRIEFCASE_ITEM = -44;
        public const int AAIMAGE_EXPORTED_ITEM = -45;
        public const int AAIMAGE_VIEW_ITEM = -47;
        public const int AAIMAGE_PROGRAM_ITEM = -48;
        public const int AAIMAGE_PRODUCT_ITEM = -49;
        public const int AAIMAGE_RICHPROJECT_ITEM = -50;
        public const int AAIMAGE_FINAL_STATUS = -66;
        public const int AAIMAGE_VERSION_FINAL_STATUS = -67;
        public const int AAIMAGE_SEARCH_QUERY = -68;
        public const int AAIMAGE_SEARCH_GLOBAL = -69;
        public const int AAIMAGE_SEARCH_PERSONAL = -70;
        public const int AAIMAGE_ENV_OPEN = -71;
        public const int AAIMAGE_ENV_CLOSED = -72;
        public const int AAIMAGE_SYSENV_OPEN = -73;
        public const int AAIMAGE_SYSENV_CLOSED = -74;
        public const int AAIMAGE_IMAGE = -75;
        public const int AAIMAGE_EXTRADOC_COLUMN = -76;
        public const int AAIMAGE_MASTERDOC = -77;
        public const int AAIMAGE_MSGROOTFOLDER = -78;
        public const int AAIMAGE_MSGFOLDER = -79;
        public const int AAIMAGE_MSGINBOX = -80;
        public const int AAIMAGE_MSGSENTITEMS = -81;

        /// <summary>
        /// Flags makes these combinable bits, for example OVERLAY_ATTACHMENT | REDLINE_REF = 0x28.
        /// </summary>
        [Flags]
        public enum AAREFINFO : uint
        {
            PROP_FLAGS_DISPLAY_RASTER = 0x2,
            REFERENCE_HAS_MOVED = 0x4, // Parent has moved and we cannot
            // upate reference path
            OVERLAY_ATTACHMENT = 0x8, // Translation mode is OVERLAY
            REFERENCE_HAS_COPIED = 0x10, // Parent has copied
            REDLINE_REF = 0x20 // Redline Reference
        }

        public enum AADMSDOCCREF : uint
        {
            DEFAULT = 0x0,
            NO_ATTR_RECORD = 0x1,
            CREATE_ATTR_RECORD = 0x2,
            NO_AUDIT_TRAIL = 0x4,
            VALID_SHAREABLE_BIT = 0x20,
            SHAREABLE = 0x40,
            USE_REFINFO_FROM_FILE = 0x80
        }

        public enum AADMSDOCDELF : uint
        {
            NO_SETCHILD = 0x1,
            NO_SETPARENT = 0x2,
            MOVE_ACTION = 0x4,
            INCLUDE_VERSIONS = 0x8
        }

        public enum AADOCVERF : uint
        {
            NONE = 0x0,
            COPY_ATTRS = 0x1,
            KEEP_RELATIONS = 0x2,
            CO = 0x4,
            NEEDS_FILE_ACCESS = 0x8
        }
        #endregion

        
        /// <summary>
        /// Returns null whenever either native step fails; isProject selects the project lookup
        /// instead of the document lookup for the same GUID.
        /// </summary>
        public static string GetPath(Guid itemGuid, bool isProject)
        {
            IntPtr pIMonikers = IntPtr.Zero;
            IntPtr pszwMonikers = IntPtr.Zero;
            Guid[] itemGuids = { itemGuid };
            bool bRes = false;
            bool bConv = false;
            string path = null;

            // The count 1 matches the one-element itemGuids array.
            if (isProject)
                bRes = NativeMethods.GetProjectMonikersByGuids(1, itemGuids, out pIMonikers);
            else
                bRes = NativeMethods.GetDocumentMonikersByGuids(1, itemGuids, out pIMonikers);

            // Conversion is attempted only when monikers were obtained, so pIMonikers is never
            // passed on while still IntPtr.Zero from a failed lookup.
            if(bRes)
                bConv = NativeMethods.MonikersToStrings(1, ref pIMonikers,
                    out pszwMonikers,
                    AAMONIKERF.RESOURCE_LOCATION
                      | AAMONIKERF.VISUAL
                );

            if (bConv)
            {
                // pszwMonikers points to an array of string pointers; the first entry belongs to
                // the single requested item and is read as a UTF-16 string.
                IntPtr pszItemMonikers = Marshal.ReadIntPtr(pszwMonikers);
                path = Marshal.PtrToStringUni(pszItemMonikers);
            }

            // The string has already been copied into managed memory above, so passing the buffer
            // to Free here does not affect the returned path.
            if (bConv)
                NativeMethods.Free(pszwMonikers);

            // The moniker buffer is freed only if the lookup succeeded, and after the string
            // buffer derived from it.
            if (bRes)
                NativeMethods.Free(pIMonikers);

            return path;
        }

        /// <summary>
        /// Returns true only when a non-empty GUID was read; on any failure itemGuid stays
        /// Guid.Empty.
        /// </summary>
        public static bool GetGuid(string itemPath, out Guid itemGuid, bool isProject)
        {

            // The one-slot array is read back after StringsToMonikers, which is expected to fill
            // its element for the single path.
            int[] pMonikersIndexes = new int[1];
            string[] pathes = { itemPath };
            bool bRes = false;
            itemGuid = Guid.Empty;

            bRes = NativeMethods.StringsToMonikers(1, pMonikersIndexes, pathes,
                    AAMONIKERF.RESOURCE_LOCATION
                    | AAMONIKERF.VISUAL
                );

            if (bRes)
            {
                IntPtr pGuid;
                if (isProject)
                    pGuid = NativeMethods.GetProjectGuidFromMoniker(pMonikersIndexes[0]);
                else
                    pGuid = NativeMethods.GetDocumentGuidFromMoniker(pMonikersIndexes[0]);

                // A zero pointer means no GUID came back, so the copy is skipped and the method
                // returns false.
                if (pGuid != IntPtr.Zero)
                {
                    // Marshal.SizeOf of a Guid is 16, so exactly 16 bytes are copied one by one
                    // from native memory and passed to the Guid(byte[]) constructor.
                    byte[] bytes = new byte[Marshal.SizeOf(itemGuid)];

                    for (int i = 0; i < bytes.Length; ++i)
                        bytes[i] = Marshal.ReadByte(pGuid, i);

                    itemGuid = new Guid(bytes);
                }
            }

            return itemGuid != Guid.Empty;
        }

        /// <summary>
        /// Only a native result of exactly 1 counts as existing; 0, negative values or any other
        /// number give false.
        /// </summary>
        public static bool IsDocumentExists(Guid documentGuid)
        {
            return NativeMethods.GUIDSelectDocument(ref documentGuid) == 1;
        }

        public static bool IsProjectExists(Guid projectGuid)
        {
            return NativeMethods.GUIDSelectProject(ref projectGuid) == 1;
        }

        /// <summary>
        /// The native result is returned unchanged, with no translation of failure values.
        /// </summary>
        public static int GetDocumentVersionsCount(Guid documentGuid)
        {
            return NativeMethods.GUIDSelectDocumentVersions(ref documentGuid);
        }

        /// <summary>
        /// The native call's result is not checked; if it leaves guids[0] untouched, the default
        /// Guid value is returned.
        /// </summary>
        public static Guid GetDocumentGUIDById(int projectId, int documentId)
        {
            AADOC_ITEM[] items = new AADOC_ITEM[1];
            items[0].lDocumentId = documentId;
            items[0].lProjectId = projectId;
            Guid[] guids = new Guid[1];

            NativeMethods.GetDocumentGUIDsByIds(1, items, guids);

            return guids[0];
        }
        
        /// <summary>
        /// projectId and documentId are always assigned from items[0], even when found is false, so
        /// callers should test the return value before using them.
        /// </summary>
        public static bool GetDocumentIdByGUID(Guid documentGuid, out int projectId, out int documentId)
        {
            AADOC_ITEM[] items = new AADOC_ITEM[1];
            Guid[] guids = new Guid[1];
            guids[0] = documentGuid;

            bool found = NativeMethods.GetDocumentIdsByGUIDs(1, guids, items);

            projectId = items[0].lProjectId;
            documentId = items[0].lDocumentId;
            return found;
        }

        public static string GetDocumentLocalFileName(Guid documentGuid)
        {
            // The 1024 capacity and the 1024 size argument must match, so the native call never
            // writes beyond the builder's buffer.
            StringBuilder stringMessage = new StringBuilder("", 1024);

            // Returns null when the native call reports failure instead of returning an empty
            // builder's contents.
            return NativeMethods.GUIDGetDocumentFileName(ref documentGuid, stringMessage, 1024) ? stringMessage.ToString() : null;
        }

        public static string GetWorkingDirectory()
        {
            // Same buffer pattern as GetDocumentLocalFileName: capacity and size argument are both
            // 1024, and failure yields null.
            StringBuilder stringMessage = new StringBuilder("", 1024);

            return NativeMethods.GetUserStringSetting(AADMS_PAR_WRK_WORKING_DIRECTORY, stringMessage, 1024) ? stringMessage.ToString() : null;
        }
    }
}
