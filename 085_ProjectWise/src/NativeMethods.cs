/*
 * Declares the DMS client's native document API as P/Invoke stubs, and adds one managed helper
 * that extends the process Path. Each stub is a static extern with [SuppressUnmanagedCodeSecurity]
 * and an EntryPoint string that repeats its name. Handles cross the boundary as raw void* or int
 * values. Strings and GUIDs come back as char* and Guid* pointers into native memory, which
 * callers read in place. UnsafeHelpers.ToGuid turns a Guid* into a Guid value and throws
 * PwException when the pointer is null. No stub keeps any state on the managed side.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace ProjectWise
{
    /// <summary>
    /// The DMS client functions that the API calls. Their declarations stand in the decompiled Module1.cs (left out
    /// of the build with the rest of its native run-time helpers) with the library name lost ("");
    /// here each names its library: dmscli, the DMS client's document API.
    /// </summary>
    internal unsafe partial class NativeMethods
    {
        /// <summary>
        /// The loader looks for a library by this bare name and adds the platform's file extension
        /// when searching, for example dmscli.dll on Windows. Every stub except
        /// aaApi_RefreshDatasourceList uses this constant.
        /// </summary>
        private const string DmsCli = "dmscli";

        /// <summary>
        /// The EntryPoint string, not the C# method name, picks the native export. Renaming the
        /// method leaves the binding intact, but changing the string breaks it on first call with
        /// an EntryPointNotFoundException. SuppressUnmanagedCodeSecurity drops the per-call code
        /// access security stack walk.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_ActivateDatasourceByHandle")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_ActivateDatasourceByHandle(void* aaDatasourceHandle);

        [DllImport(DmsCli, EntryPoint = "aaApi_ClearMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_ClearMoniker(void* aaMoniker);

        [DllImport(DmsCli, EntryPoint = "aaApi_CopyMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_CopyMoniker(void* aaMoniker);

        [DllImport(DmsCli, EntryPoint = "aaApi_CreateMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_CreateMoniker();

        [DllImport(DmsCli, EntryPoint = "aaApi_DeleteEnv")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_DeleteEnv(int lEnvKey);

        [DllImport(DmsCli, EntryPoint = "aaApi_DestroyMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_DestroyMoniker(void* aaMoniker);

        /// <summary>
        /// Pointer parameters such as this void* pass as native-sized values with no marshaling, so
        /// the handle reaches the library exactly as the caller holds it.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferFree")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void aaApi_DmsDataBufferFree(void* hDataBuf);

        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferGetCount")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_DmsDataBufferGetCount(void* hDataBuf);

        /// <summary>
        /// A Guid* return is copied as a bare address; nothing managed owns or frees the memory it
        /// points to. Read it through UnsafeHelpers.ToGuid, which throws PwException on a null
        /// pointer.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferGetGuidProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern Guid* aaApi_DmsDataBufferGetGuidProperty(void* hDataBuf, int lPropertyId, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferGetNumericProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_DmsDataBufferGetNumericProperty(void* hDataBuf, int lPropertyId, int lRow);

        /// <summary>
        /// A char* return is read as UTF-16 text in native memory. The marshaler makes no string
        /// copy and frees nothing, so callers must copy the text before the buffer behind hDataBuf
        /// changes.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferGetStringProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_DmsDataBufferGetStringProperty(void* hDataBuf, int lPropertyId, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferGetUint64Property")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern ulong aaApi_DmsDataBufferGetUint64Property(void* hDataBuf, int lPropertyId, int lRow);

        /// <summary>
        /// A void* return is a raw address; a null return reaches the caller unchanged, with no
        /// exception raised.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferSelect")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_DmsDataBufferSelect(int lDsoHandle);

        [DllImport(DmsCli, EntryPoint = "aaApi_DmsDataBufferSelectById")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_DmsDataBufferSelectById(int lDataSourceId, int lObjectType);

        [DllImport(DmsCli, EntryPoint = "aaApi_FreeChklSet")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_FreeChklSet(void* hChklSet);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetActiveDatasource")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_GetActiveDatasource();

        [DllImport(DmsCli, EntryPoint = "aaApi_GetChklSetGuidProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern Guid* aaApi_GetChklSetGuidProperty(void* hChklSet, int chklSetPropertyId, int row);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetChklSetItemCount")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_GetChklSetItemCount(void* hChklSet);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetChklSetNumericProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_GetChklSetNumericProperty(void* hChklSet, int chklSetPropertyId, int row);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetChklSetStringProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetChklSetStringProperty(void* hChklSet, int chklSetPropertyId, int row);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetCurrentUserId")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetCurrentUserId();

        [DllImport(DmsCli, EntryPoint = "aaApi_GetDatasourceHandleFromMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_GetDatasourceHandleFromMoniker(void* aaDMSDsoHandle);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetDatasourceMonikerByHandle")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_GetDatasourceMonikerByHandle(void* aaDatasource);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetDocumentGuidFromMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern Guid* aaApi_GetDocumentGuidFromMoniker(void* aaDocumentMoniker);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetEnvNumericProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetEnvNumericProperty(int lEnvKey, int lEnvPropertyId);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetEnvStringProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetEnvStringProperty(int lEnvKey, int lEnvPropertyId);

        /// <summary>
        /// The error-text getters return bare char* pointers, so the caller must check for null
        /// before reading or copying the text.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_GetErrorLogFile")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetErrorLogFile();

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLastErrorDetail")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetLastErrorDetail();

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLastErrorId")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetLastErrorId();

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLastErrorMessage")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetLastErrorMessage();

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLinkDataDataBufferColumnCount")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_GetLinkDataDataBufferColumnCount(void* hDataBuff);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLinkDataDataBufferColumnValue")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetLinkDataDataBufferColumnValue(void* hDataBuff, int lColumn, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLinkDataDataBufferNumericColumnValue")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_GetLinkDataDataBufferNumericColumnValue(void* hDataBuff, int lColumn, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLinkDataDataBufferNumericProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_GetLinkDataDataBufferNumericProperty(void* hDataBuff, int lPropertyId, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetLinkDataDataBufferStringProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_GetLinkDataDataBufferStringProperty(void* hDataBuff, int lPropertyId, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetProjectGuidFromMoniker")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern Guid* aaApi_GetProjectGuidFromMoniker(void* aaProjectMoniker);

        [DllImport(DmsCli, EntryPoint = "aaApi_GetWriteErrorLogMode")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_GetWriteErrorLogMode();

        /// <summary>
        /// The flag passes as an unsigned 32-bit value.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_Initialize")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_Initialize(uint loadLastADS);

        [DllImport(DmsCli, EntryPoint = "aaApi_IsCurrentUserAdmin")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_IsCurrentUserAdmin();

        [DllImport(DmsCli, EntryPoint = "aaApi_LogoutByHandle")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_LogoutByHandle(void* aaDatasourceHandle);

        /// <summary>
        /// Unlike every other stub, this one binds to MMSDMSCLNT.dll, so it loads that library, not
        /// the one named by DmsCli.
        /// </summary>
        [DllImport("MMSDMSCLNT.dll", EntryPoint = "aaApi_RefreshDatasourceList")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_RefreshDatasourceList();

        [DllImport(DmsCli, EntryPoint = "aaApi_SelectColumnsByTableDataBuffer")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_SelectColumnsByTableDataBuffer(int lDatasourceObj);

        [DllImport(DmsCli, EntryPoint = "aaApi_SelectEnvsForProject")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_SelectEnvsForProject(int param0, int param1);

        [DllImport(DmsCli, EntryPoint = "aaApi_SelectProjectDataBuffer")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_SelectProjectDataBuffer(int lParentProject);

        [DllImport(DmsCli, EntryPoint = "aaApi_SelectUserDataBufferById")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern void* aaApi_SelectUserDataBufferById(int nPropertyId);

        [DllImport(DmsCli, EntryPoint = "aaApi_SetWriteErrorLogMode")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_SetWriteErrorLogMode(int wLogMode);

        [DllImport(DmsCli, EntryPoint = "aaApi_SqlSelectDataBufGetColumnCount")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_SqlSelectDataBufGetColumnCount(void* hBuff);

        [DllImport(DmsCli, EntryPoint = "aaApi_SqlSelectDataBufGetNumericProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern int aaApi_SqlSelectDataBufGetNumericProperty(void* hBuff, int lColumn, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_SqlSelectDataBufGetStringProperty")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_SqlSelectDataBufGetStringProperty(void* hBuff, int lColumn, int lRow);

        [DllImport(DmsCli, EntryPoint = "aaApi_SqlSelectDataBufGetValue")]
        [SuppressUnmanagedCodeSecurity]
        internal unsafe static extern char* aaApi_SqlSelectDataBufGetValue(void* hBuff, int lColumn, int lRow);

        /// <summary>
        /// A void return gives the caller no status to check.
        /// </summary>
        [DllImport(DmsCli, EntryPoint = "aaApi_Uninitialize")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern void aaApi_Uninitialize();

        [DllImport(DmsCli, EntryPoint = "aaApi_UnregisterAuditTrailObjectType")]
        [SuppressUnmanagedCodeSecurity]
        internal static extern int aaApi_UnregisterAuditTrailObjectType(int lObjectTypeId);

        /// <summary>Appends a folder to the process's Path (Module1.AppendToPathVariable, managed in the original).</summary>
        internal static void aaApi_AppendPathToEnvironmentVariable(string path)
        {
            // Only the process's own environment block is read. On Windows the variable name
            // lookup ignores case, so Path also finds PATH.
            string environmentVariable = System.Environment.GetEnvironmentVariable("Path");
            string value;
            if (environmentVariable != null)
            {
                // Any occurrence of path as a substring counts as already present, and the method
                // then returns with Path unchanged. For example, with Path "C:\a;C:\b" and path
                // "C:\a", IndexOf gives 0 and nothing is added. An empty path is also found at
                // index 0.
                if (environmentVariable.IndexOf(path) != -1)
                {
                    return;
                }
                // The folder goes on the end, so folders already listed keep their search priority
                // over it.
                value = environmentVariable + ";" + path;
            }
            else
            {
                // With no Path variable at all, the folder becomes the whole value.
                value = path;
            }
            // This sets the variable for the current process only, and for child processes started
            // afterward. DllImport libraries load on their first call, so this must run before
            // that call if the folder is needed to find them.
            System.Environment.SetEnvironmentVariable("Path", value);
        }
    }
}
