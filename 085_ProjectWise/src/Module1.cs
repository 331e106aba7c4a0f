/*
 * Connects managed code to the aaApi interface, to Win32 pointer encoding and to C runtime entry
 * points, and holds the raw-memory helpers and module lifetime routines that sit beside those
 * imports. The managed helpers work directly on native blocks. Each vector-like block is read as
 * begin, end and capacity-end words at offsets 0, 4 and 8, and the object at offset 12 is passed
 * on as _Al; pointers inside these blocks are stored as 4-byte ints. Growth helpers propose a
 * capacity, push helpers re-find aliased sources after growth, and tidy helpers free storage and
 * zero the three words. Search callbacks and load-failure messages reach managed objects through
 * GCHandle values kept in native words. Startup and unload use the static progress fields, the
 * counter ql and an exit-function list whose encoded begin and end are guarded by a lazily created
 * lock object, so _initatexit_m or _initatexit_app_domain must create that list before
 * _atexit_helper appends to it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using b;
using NativeStd;

internal partial class Module1
{
	/// <summary>
	/// OnDomainUnload does nothing while this is zero. ResetExitCallbackCount is the only writer
	/// shown, and it sets the count back to zero.
	/// </summary>
	[FixedAddressValueType]
	internal static int ExitCallbackCount;

	/// <summary>
	/// One-shot latch. OnDomainUnload swaps in 1 with Interlocked.Exchange and goes on only if the
	/// old value was 0, so repeated or concurrent unload events run the exit path at most once
	/// until ResetUninitializeFlag stores 0 again.
	/// </summary>
	[FixedAddressValueType]
	internal static int UninitializeFlag;

	/// <summary>
	/// Cleared by ResetUnloadHandled together with the other per-module state resets further down.
	/// </summary>
	[FixedAddressValueType]
	internal static bool UnloadHandled;

	/// <summary>
	/// Each of the four Progress.State fields here is set back to NotStarted by its own Reset
	/// method; none of the code shown moves them forward.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress.State DomainProgress;

	[FixedAddressValueType]
	internal static Progress.State ThreadProgress;

	[FixedAddressValueType]
	internal static Progress.State ModuleProgress;

	[FixedAddressValueType]
	internal static Progress.State StartupProgress;

	/// <summary>
	/// Capacity of the app-domain exit list in 4-byte slots, not a count of registered functions.
	/// _initatexit_app_domain sets it to 32 to match the 128-byte block it allocates, and
	/// _atexit_helper raises it whenever it enlarges the block.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;

	/// <summary>
	/// Holds the list start in the form EncodePointer returns, so every reader must pass it through
	/// DecodePointer before using it as an address, as _atexit_helper does on each call.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitbegin_app_domain;

	/// <summary>
	/// Encoded one-past-last slot of the same list. Right after initialisation it equals the begin
	/// value, which is what an empty list looks like.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Raw value of a GCHandle. GetValueHandleTarget rebuilds a handle from it with
	/// GCHandle.FromIntPtr, and SetValueHandleTarget sets it to null before handing the new object
	/// to ahw.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static void* ValueHandle;

	/// <summary>
	/// Nesting depth of EnterLockScope and ExitLockScope. It restarts at 0 each time a fresh lock
	/// object is created, and ahy runs when the count falls back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int LockDepth;

	/// <summary>
	/// Reverses EncodePointer. The exit-list helpers decode begin and end on every call and never
	/// keep a decoded copy in a static field.
	/// </summary>
	[DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	public unsafe static extern void* DecodePointer(void* Ptr);

	[DllImport("MSVCR100.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_encoded_null")]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	public unsafe static extern void* _encoded_null();

	/// <summary>
	/// Every value stored into an exit-list begin or end field goes through this call first, both
	/// when the list is created and after each append.
	/// </summary>
	[DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	public unsafe static extern void* EncodePointer(void* Ptr);

	/// <summary>
	/// AllocateMemory and AllocateRaw bind the same entry point with the same calling convention,
	/// so they are interchangeable and their blocks go to the same single-argument delete.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "??2@YAPAXI@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* AllocateMemory(uint rhs);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxQueryExceptionSize", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int __CxxQueryExceptionSize();

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxDetectRethrow", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxDetectRethrow(void* pExcept);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "DeleteCriticalSection", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void DeleteCriticalSection(_RTL_CRITICAL_SECTION* param0);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "_CxxThrowException", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void _CxxThrowException(void* pExceptionObject, _s__ThrowInfo* pThrowInfo);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxUnregisterExceptionObject", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __CxxUnregisterExceptionObject(void* pExceptionObject, int _FreeType);

	/// <summary>
	/// Single-argument native release used by every Deallocate and Tidy helper. The two-argument
	/// managed delete further down is a separate overload with an empty body.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "??3@YAXPAX@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void delete(void* ptr);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxExceptionFilter", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxExceptionFilter(void* ptr, void* param1, int param2, void* param3);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_amsg_exit", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void ReleaseBlock(void* @val);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxRegisterExceptionObject", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxRegisterExceptionObject(void* pExceptionObject, void* pExceptionInfo);

	/// <summary>
	/// The count is in bytes and the ranges may overlap. That is why the character, pointer,
	/// integer and double move helpers multiply element counts by 2, 4 or 8 and can shift ranges
	/// inside one buffer.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "memmove", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* memmove(void* dest, void* src, uint cnt);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_invalid_parameter_noinfo_noreturn", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void InvalidParameterNoReturn(sbyte* param0);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_invalid_parameter_noinfo", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void InvalidParameter(sbyte* param0);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "??4exception@std@@QAEAAV01@ABV01@@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern exception* AssignException(exception* pthis, exception* param1);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "??0exception@std@@QAE@ABQBD@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern exception* ConstructException(exception* pthis, sbyte** _Message);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "??1exception@std@@UAE@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void DestroyException(exception* pthis);

	/// <summary>
	/// The aaApi declarations from here on use StdCall and pass text as char pointers, which are
	/// 16-bit characters in C#. Handles come back as void*, int or uint, depending on the function.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ActivateDatasourceByHandle", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_ActivateDatasourceByHandle(void* aaDatasourceHandle);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetActiveDatasource", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GetActiveDatasource();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_Uninitialize", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void aaApi_Uninitialize();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_Initialize", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_Initialize(uint loadLastADS);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetAPIVersion", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetAPIVersion(int* pVersionMajor, int* pVersionMinor, int* pServicePack, int* pHotFix);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CreateAuditTrailRecordByGUID", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_CreateAuditTrailRecordByGUID(int lObjectTypeId, _GUID* guidObject, int lObjectAction, char* wsObjectName, int nObjectVersion, int lChecklistId, char* wsCallingApp, _GUID* guidAdditionalInfo);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_UnregisterAuditTrailObjectType", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_UnregisterAuditTrailObjectType(int lObjectTypeId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_RegisterAuditTrailActionType", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_RegisterAuditTrailActionType(int lObjectTypeId, int lActionId, char* wsDescription);

	/// <summary>
	/// Each data-buffer reader takes a buffer handle, a numeric property id and a row index, and
	/// returns one value of the type its name states.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferGetGuidProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern _GUID* aaApi_DmsDataBufferGetGuidProperty(void* hDataBuf, int lPropertyId, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferGetStringProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_DmsDataBufferGetStringProperty(void* hDataBuf, int lPropertyId, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferGetUint64Property", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern ulong aaApi_DmsDataBufferGetUint64Property(void* hDataBuf, int lPropertyId, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferGetNumericProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_DmsDataBufferGetNumericProperty(void* hDataBuf, int lPropertyId, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferSelect", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_DmsDataBufferSelect(int lDsoHandle);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferGetCount", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_DmsDataBufferGetCount(void* hDataBuf);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferFree", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void aaApi_DmsDataBufferFree(void* hDataBuf);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetChklSetGuidProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern _GUID* aaApi_GetChklSetGuidProperty(void* hChklSet, int chklSetPropertyId, int row);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetChklSetStringProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetChklSetStringProperty(void* hChklSet, int chklSetPropertyId, int row);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetChklSetNumericProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetChklSetNumericProperty(void* hChklSet, int chklSetPropertyId, int row);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetChklSetItemCount", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetChklSetItemCount(void* hChklSet);

	/// <summary>
	/// ReleaseAutoHandle calls this only for handles its holder owns, and ignores the returned
	/// status.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_FreeChklSet", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_FreeChklSet(void* hChklSet);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_LogoutByHandle", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_LogoutByHandle(void* aaDatasourceHandle);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_AdminLogin", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_AdminLogin(int lDataSourceId, char* wsUserName, char* wsPassword, char* wsWorkingDir);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_Login", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_Login(int lDataSourceId, char* wsUserName, char* wsPassword, char* wsDataSourceName, char* wsWorkingDir);

	/// <summary>
	/// Both name getters write into a caller buffer whose size is passed next to it; the
	/// internal-name variant takes that size as uint, the other as int.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetInternalDatasourceName", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetInternalDatasourceName(void* hAaDsHandle, char* wsInternalDataSourceName, uint dwSize);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDatasourceNameByHandle", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetDatasourceNameByHandle(void* hAaDsHandle, char* wsDataSourceName, int lBuffSize);

	[DllImport("MMSDMSCLNT.dll", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_RefreshDatasourceList", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_RefreshDatasourceList();

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?_Tidy@_Container_base0@std@@IAEXXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void TidyContainer(_Container_base0* pthis);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ModifyDocument2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ModifyDocument2(_AADOC_PARAM* pDocumentInfo);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDNewDocumentVersion", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDNewDocumentVersion(uint aaDmsDsoHandle, _GUID* pDocGuid, char* wsChkinFilename, char* wsChkoutFilename, _GUID* pNewGuid);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ChangeDocumentFile4", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ChangeDocumentFile4(int lDatasourceId, int lChecklistId, uint bMakeCopy, char* wsDocumentIdOrName, char* wsNewDocFullPath, char* wsParentFolderIdOrPath);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDChangeDocumentFile", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDChangeDocumentFile(_GUID* pDocGuid, char* wsNewDocFullPath);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDMoveDocument2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDMoveDocument2(_GUID* srcDocGuid, _GUID* destFolderGuid, _GUID* newDocGuid, char* wsDestDocName, char* wsDestFolderName, char* wsDestFilename, char* wsDestFilePath, uint lFlags);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDFreeDocument", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDFreeDocument(_GUID* pDocGuid, int forceDelete);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDDeleteDocument", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDDeleteDocument(uint dataSourceHandle, _GUID* pDocGuid);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDCreateDocument", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDCreateDocument(_GUID* pDocGuid, _GUID* pProjectGuid, int lSecurity, int lState, int lCategory, int lBase, int lLocked, int bPropagateAccess, char* wsDmsFileFullPath, char* wsDisclaimerName, char* wsUIName, char* wsDescription, char* wsLocalFilename, int bNoCheckout, uint nCloakMask, char* wsLocalFilePath, int lChecklistId, int* lDsoId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_FetchDocumentFromServerExt3", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_FetchDocumentFromServerExt3(uint pCurDatasource, int lOperation, int lChecklistId, int lSecurity, char* wsFullFilenameToFetch, char* wsDestinationFolder, char* wsLocalFilename, int lVersionFlags, void** wsResultFilename, void* lCIdLink);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDFetchDocumentFromServerExt", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDFetchDocumentFromServerExt(uint pCurDatasource, _GUID* guidToFetch, int lOperation, char* wsDestinationFolder, char* wsLocalFilename, int lVersionFlags, void** wsResultFilename);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDocumentGUIDsByIds", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetDocumentGUIDsByIds(int count, _AADOC_ITEM* pDocIDs, _GUID* pGUIDs);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDocumentIdsByGUIDs", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetDocumentIdsByGUIDs(int count, _GUID* pGUIDs, _AADOC_ITEM* pDocIDs);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSelectDocumentDataBufferByNameProp", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GUIDSelectDocumentDataBufferByNameProp(_GUID* pDocGuid, char* wPropertyName, char* wPropertyValue, char* wPropertyValue2, char* wPropertyValue3);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSelectDocumentDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GUIDSelectDocumentDataBuffer(_GUID* pDocGuid);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CreateEnvAttr", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_CreateEnvAttr(int lEnvId, _AAEALINKAGE* pAALinkage, int* lEnvAttrId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_UpdateEnvAttr", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_UpdateEnvAttr(int lEnvId, int lEnvAttrId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SetLinkDataColumnValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SetLinkDataColumnValue(int lColumn, int lInfoType, char* wsValue);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_UpdateLinkDataColumnValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_UpdateLinkDataColumnValue(int lColumn, int lInfoType, char* wsValue);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_FreeLinkDataInsertDesc", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_FreeLinkDataInsertDesc();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_FreeLinkDataUpdateDesc", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_FreeLinkDataUpdateDesc();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSelectLinkDataDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GUIDSelectLinkDataDataBuffer(int lEnvId, int lConn, _GUID* pObjectGuid, int lInfoType, int lCategory, char* wsCriteria, int* lSelectColumns, int lSelectColumnsCount, uint bBufferHasColumnHeaders);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLinkDataDataBufferColumnCount", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetLinkDataDataBufferColumnCount(void* hDataBuff);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLinkDataDataBufferColumnValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetLinkDataDataBufferColumnValue(void* hDataBuff, int lColumn, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLinkDataDataBufferNumericColumnValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetLinkDataDataBufferNumericColumnValue(void* hDataBuff, int lColumn, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLinkDataDataBufferStringProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetLinkDataDataBufferStringProperty(void* hDataBuff, int lPropertyId, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLinkDataDataBufferNumericProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetLinkDataDataBufferNumericProperty(void* hDataBuff, int lPropertyId, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DeleteEnv", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_DeleteEnv(int lEnvKey);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CreateEnv", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_CreateEnv(int* lEnvKey, int lEnvId, char* wsSourceRepository, char* wsHostRepository, char* wsDescription, char* wsExternalEnvironment, int lShapeType, int lEnvironType);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectEnvsForProject", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectEnvsForProject(int param0, int param1);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetEnvStringProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetEnvStringProperty(int lEnvKey, int lEnvPropertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetEnvNumericProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetEnvNumericProperty(int lEnvKey, int lEnvPropertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DmsDataBufferSelectById", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_DmsDataBufferSelectById(int lDataSourceId, int lObjectType);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLastErrorId", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetLastErrorId();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SetLastError", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SetLastError(int nMMSErrorCode, char* wsErrorMessage, char* wsErrorDetail);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetFExtensionApplication", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetFExtensionApplication(char* extension);

	/// <summary>
	/// Secure C runtime copy whose second argument is the destination size in wide characters, not
	/// in bytes.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "wcscpy_s", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int wcscpy_s(char* _Dest, uint _SizeInWords, char* _Src);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "??2@YAPAXI@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* AllocateRaw(uint _Size);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectColumnsByTableDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectColumnsByTableDataBuffer(int lDatasourceObj);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SetWriteErrorLogMode", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SetWriteErrorLogMode(int wLogMode);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetWriteErrorLogMode", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetWriteErrorLogMode();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SetErrorLogFile", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SetErrorLogFile(char* lHandle, int bWritePermission);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetErrorLogFile", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetErrorLogFile();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_InitializeLogging", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_InitializeLogging(char* wsDirectory);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDatasourceHandleFromMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GetDatasourceHandleFromMoniker(void* aaDMSDsoHandle);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDocumentGuidFromMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern _GUID* aaApi_GetDocumentGuidFromMoniker(void* aaDocumentMoniker);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetProjectGuidFromMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern _GUID* aaApi_GetProjectGuidFromMoniker(void* aaProjectMoniker);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_MonikersToStrings", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_MonikersToStrings(int monikerType, void** aaMonikerArray, char*** targetStringArray, uint nMonikers);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ExpandMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ExpandMoniker(void* aaMoniker, char*** targetStringArray, uint* pStringCount, uint pathOptions);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_StringsToMonikers", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_StringsToMonikers(int monikerType, void** aaMonikerArray, char** sourceStringArray, uint nMonikers);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDocumentMonikersByGuids", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetDocumentMonikersByGuids(int count, _GUID* pDocGuids, void** pDocMonikers);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetProjectMonikersByGuids", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetProjectMonikersByGuids(int count, _GUID* pProjectGuids, void** pProjectMonikers);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ClearMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ClearMoniker(void* aaMoniker);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CopyMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_CopyMoniker(void* aaMoniker);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DestroyMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_DestroyMoniker(void* aaMoniker);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetDatasourceMonikerByHandle", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GetDatasourceMonikerByHandle(void* aaDatasource);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CreateMoniker", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_CreateMoniker();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetProjectPropertyStringProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetProjectPropertyStringProperty(int lProjectKey, int lProjectPropertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectProjectProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SelectProjectProperty(_GUID* pProjectGuid, _GUID* pPropertyGuid, int lProjectPropertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDModifyProject2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDModifyProject2(_AADMSPROJGUIDTITEM* pProjectAttr);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ModifyProject3", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ModifyProject3(_AADMSPROJITEM* pDocumentInfo, uint bPropagateAccess);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSetParentProject", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDSetParentProject(_GUID* guidProject, _GUID* guidNewParentProject);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SetParentProject", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SetParentProject(int param0, int param1);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDCreateProject2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDCreateProject2(_AADMSPROJGUIDTITEM* pProjectInfo, _GUID* pNewProjectGuid, _GUID* pNewPropertyGuid);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetProjectGUIDsByIds", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetProjectGUIDsByIds(int count, int* pProjectIds, _GUID* pGUIDs);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetProjectIdsByGUIDs", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetProjectIdsByGUIDs(int count, _GUID* pGUIDs, int* pProjectIds);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectProjectDataBufferByStruct", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectProjectDataBufferByStruct(int lDatasourceObj, _AADMSPROJITEM* pProjectInfo);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectProjectDataBufferFromBranch", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectProjectDataBufferFromBranch(int lDataSourceId, char* wsFolderOrProjectPath, char* wsDocMask, char* wsBriefCaseMask, char* wsPackageMask);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSelectProjectDataBufferByStruct", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GUIDSelectProjectDataBufferByStruct(_GUID* pProjectGuid, _AADMSPROJGUIDTITEM* pProjectInfo);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSelectProjectDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GUIDSelectProjectDataBuffer(_GUID* pProjectGuid);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectProjectDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectProjectDataBuffer(int lParentProject);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLastErrorMessage", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetLastErrorMessage();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetLastErrorDetail", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetLastErrorDetail();

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?insert@?$map@W4_BuildObjectTypeProperty@std@@VExtendedDmsItemProperty@ProjectWise@@U?$less@W4_BuildObjectTypeProperty@std@@@2@V?$allocator@U?$pair@$$CBW4_BuildObjectTypeProperty@std@@VExtendedDmsItemProperty@ProjectWise@@@std@@@2@@std@@QAE?AU?$pair@V?$_Tree_const_iterator@V?$_Tree_val@U?$_Tmap_traits@W4_BuildObjectTypeProperty@std@@VExtendedDmsItemProperty@ProjectWise@@U?$less@W4_BuildObjectTypeProperty@std@@@2@V?$allocator@U?$pair@$$CBW4_BuildObjectTypeProperty@std@@VExtendedDmsItemProperty@ProjectWise@@@std@@$0A@@std@@@std@@@2@_N@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern r* InsertMapEntry(r* pthis, int value);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?str@?$basic_ios@_WU?$char_traits@_W@std@@@std@@QBEPB_WXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetBufferBegin(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?c_str@?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QBEPB_WXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetWideCString(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?data@?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QBEPB_WXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetReadEnd(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?push_back@?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QAEX_W@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void SetReadArea(n* pthis, char* first, char* next, char* last);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?c_str@?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QBEPBDXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetWriteEnd(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?insert@?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QAEAAV12@_KPBD@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void SetWriteArea(n* pthis, char* first, char* last);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?insert@?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QAEAAV12@_KD@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void SetWriteArea(n* pthis, char* first, char* next, char* last);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?get@?$_String_iter@V?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@@std@@QBE_WXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U2)]
	internal unsafe static extern char GetIteratorChar(q* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "??E?$_String_iter@V?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@@std@@QAE?AV01@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern q* AdvanceIterator(q* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?insert@?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QAE?AV?$_String_iter@V12@@2@V?$_String_const_iterator@V12@@2@0@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern r* InsertRange(r* pthis, n* param1, [MarshalAs(UnmanagedType.U1)] bool param2, int param3);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?begin@?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QAE?AV?$_String_iter@V12@@2@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern n* GetBegin(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?find@?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QBE_K_WV32@@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern long FindText(n* pthis, char* _Ptr, long _Off);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "??1exception@std@@UAE@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern exception* ReleaseException(exception* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?width@ios_base@std@@QBEJXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern long GetWidth(ios_base* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?width@ios_base@std@@QAEJJ@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern long SetWidth(ios_base* pthis, long _Newwidth);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?put@?$basic_ostream@_WU?$char_traits@_W@std@@@std@@QAEAAV12@_W@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern ushort PutChar(n* pthis, [MarshalAs(UnmanagedType.U2)] char _Ch);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?width@ios_base@std@@AAEXH@Z", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void SetStreamWidth(n* pthis, int _W);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?_Osfx@?$basic_ostream@_WU?$char_traits@_W@std@@@std@@IAEXXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void FinishOutput(n* pthis, int param1);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?str@ios_base@std@@QAE?AV12@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetReadPointer(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?_Tidy@?$basic_stringbuf@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@IAEXXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetWriteBase(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?str@?$basic_stringbuf@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QBE?AV?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@2@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* GetWritePointer(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?_Tidy@?$basic_stringbuf@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@IAEXXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void TidyWideBuffer(n* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?str@?$basic_stringbuf@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@QBE?AV?$basic_string@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@2@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void GetWideBufferString(r* pthis);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__ProcessUnhandledException", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static extern bool ProcessUnhandledException();

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?width@ios_base@std@@QBEHXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int GetIntWidth(ios_base* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?_Tidy@?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@IAEXXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void TidyNarrowString(r* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?c_str@?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QBEPBDXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern n* GetNarrowCString(q* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?_Apply_operator@?$basic_ostream@DU?$char_traits@D@std@@@std@@IAE_NW4State@io_state@ios_base@2@B", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void ApplyOperator(q* pthis, int state, [MarshalAs(UnmanagedType.U1)] bool A);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?destroy@?$basic_stringbuf@_WU?$char_traits@_W@std@@V?$allocator@_W@2@@std@@UAE?AHXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern r* DestroyWideBuffer(r* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?str@?$basic_ostringstream@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QAE?AV?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@2@XZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern r* GetStreamString(q* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static extern bool IsStreamGood(ios_base* pthis);

	[DllImport("", CallingConvention = CallingConvention.ThisCall, EntryPoint = "?destroy@?$basic_stringbuf@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@UAE?AHXZ", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void DestroyNarrowBuffer(q* pthis);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SQueryCriDataBufferAddCriterion", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SQueryCriDataBufferAddCriterion(void* pCSIEvalString, int lParenthesisLeft, int lPropertyId, _GUID* pGuid, char* wsValue, int lOperand, int lParenthesisRight, int lConjunction, char* wDocType);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_FindItemsToBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_FindItemsToBuffer(_SearchContext* SearchDescriptor, void* hCriteriaDataBuffer, int* pItemCount, _FINDDOC_RESULTS** pResultsPtr);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DeleteReferenceInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_DeleteReferenceInformation2(ulong aaDSOHandle, _GUID* guid, int propertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ModifyReferenceInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ModifyReferenceInformation2(ulong aaDSOHandle, _GUID* guid, int propertyId, _GUID* newGuid, int newPropertyId, int newPropertyValue, int referenceType, int refToDataSourceId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CreateReferenceInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_CreateReferenceInformation2(ulong aaDSOHandle, _GUID* guid, int propertyId, _GUID* newGuid, int newPropertyId, int newPropertyValue, int referenceType, int refToDataSourceId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectReferenceInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectReferenceInformation2(ulong aaDSOHandle, _GUID* guid, int propertyId, _GUID* newGuid, int newPropertyId, int newPropertyValue, int refModelId, int refToDataSourceId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectReferenceInformation", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectReferenceInformation(ulong aaDSOHandle, _GUID* guid, int propertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_DeleteModelInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_DeleteModelInformation2(_GUID* guid, int modelId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ModifyModelInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ModifyModelInformation2(_GUID* guid, int modelId, char* value, char* viewfile, int flags);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_CreateModelInformation2", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_CreateModelInformation2(_GUID* guid, int modelId, char* value, char* viewfile, int flags);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectModelInformation", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectModelInformation(_GUID* guid, int modelId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDCreateSet", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GUIDCreateSet(_GUID* pSetGuid, _GUID* ownerDocumentGuid, int* pSetId, int propertyTypeId, int setAttributes, char* pSetName, char* pSetDescription, _GUID* userGUID, _GUID* workGUID, int modelId, char* internalString, int* lErrorId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GUIDSelectSetReferencesDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_GUIDSelectSetReferencesDataBuffer(_GUID* guidSet);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetNumericProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SqlSelectDataBufGetNumericProperty(void* hBuff, int lColumn, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetStringProperty", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_SqlSelectDataBufGetStringProperty(void* hBuff, int lColumn, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetValuePtr", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SqlSelectDataBufGetValuePtr(void* hBuff, int lColumn, int lRow, int* lColumnDataType);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetDoubleValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SqlSelectDataBufGetDoubleValue(void* hBuff, int lColumn, int lRow, double* pResult);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetNumericValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SqlSelectDataBufGetNumericValue(void* hBuff, int lColumn, int lRow, int* pResult);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetValue", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_SqlSelectDataBufGetValue(void* hBuff, int lColumn, int lRow);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBufGetColumnCount", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SqlSelectDataBufGetColumnCount(void* hBuff);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SqlSelectDataBuffer", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SqlSelectDataBuffer(char* lpwSQLStatement, _AABINDREQ_stc* pParamStruct);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_ExecuteSqlStatement", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_ExecuteSqlStatement(char* lpSQLStatement);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetUserPassword", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* aaApi_GetUserPassword(char* wsUserName);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SelectUserDataBufferById", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* aaApi_SelectUserDataBufferById(int nPropertyId);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_SetWorkingDirectory", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_SetWorkingDirectory(char* wsDirectory);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetUserStringSetting", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int aaApi_GetUserStringSetting(int lUserStringFunction, char* wsString, int nBuffer);

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_GetCurrentUserId", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetCurrentUserId();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "aaApi_IsCurrentUserAdmin", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_IsCurrentUserAdmin();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* _getFiberPtrId();

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_amsg_exit", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _amsg_exit(int @val);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void __security_init_cookie();

	[DllImport("", CallingConvention = CallingConvention.StdCall, EntryPoint = "Sleep", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void Sleep(uint dwMilliseconds);

	/// <summary>
	/// C runtime cleanup that leaves the process running. ExitNativeModule calls it only while qo
	/// is set, and then marks the native startup state uninitialised.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_cexit", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _cexit();

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "__FrameUnwindFilter", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* pExPtrs);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "terminate", SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void terminate();

	/// <summary>
	/// Passes the address of the static method si to _atexit_m. Taking a function pointer this way
	/// requires si to be a static, parameterless method returning void.
	/// </summary>
	internal unsafe static void RegisterExitCallback()
	{
		_atexit_m((delegate*<void>)(&si));
	}

	/// <summary>
	/// _Count is in wide characters and is doubled to bytes for memmove, so copying 5 characters
	/// moves 10 bytes. Overlap is allowed, and the destination pointer comes back unchanged.
	/// </summary>
	internal unsafe static char* CopyChars(char* _First1, char* _First2, uint _Count)
	{
		return (char*)memmove(_First1, _First2, _Count * 2);
	}

	/// <summary>
	/// Calls sq with false and 0 on the raw record, then calls sp with _Right, offset 0 and
	/// uint.MaxValue as the count limit. ConstructStringFromChars, ConstructEmptyString and
	/// MoveConstructString open with the same sq call; the destroy paths pass true instead.
	/// </summary>
	[SpecialName]
	internal unsafe static NativeSizedStruct* CopyConstructString(NativeSizedStruct* _Rec, NativeSizedStruct* _Right)
	{
		sq(_Rec, false, 0u);
		sp(_Rec, _Right, 0u, uint.MaxValue);
		return _Rec;
	}

	/// <summary>
	/// Passes true to sq, the same call MoveAssignString makes on its destination. The 28-byte
	/// record itself is not freed here.
	/// </summary>
	internal unsafe static void DestroyString(NativeSizedStruct* _Rec)
	{
		sq(_Rec, true, 0u);
	}

	/// <summary>
	/// The allocator and count arguments are not read; the block is released by pointer alone, as
	/// in every other Deallocate helper in this class.
	/// </summary>
	internal unsafe static void DeallocateChars(NativeEmptyRecord* _Rec, char* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Adds a directory to the process Path variable unless that text already occurs somewhere in
	/// it, with ';' as the separator.
	/// </summary>
	internal static void AppendToPathVariable(string path)
	{
		string environmentVariable = Environment.GetEnvironmentVariable("Path");
		string value;
		if (environmentVariable != null)
		{
			// This is a substring test, not a test per entry. With Path set to C:\Tools;C:\ToolsX,
			// a request for C:\Tool is found inside the first entry and Path stays unchanged.
			if (environmentVariable.IndexOf(path) != -1)
			{
				return;
			}
			// Example: Path C:\A with path D:\B gives C:\A;D:\B. No trailing separator is checked
			// for, so C:\A; becomes C:\A;;D:\B.
			value = environmentVariable + ";" + path;
		}
		else
		{
			// When Path is unset, the new value is just the given directory, with no separator.
			value = path;
		}
		// The two-argument overload changes only this process's environment. Child processes
		// started afterwards inherit the new value; user and machine settings are not touched.
		Environment.SetEnvironmentVariable("Path", value);
	}

	/// <summary>
	/// Runs ta on the same memory and returns the pointer so the call can be chained like a
	/// constructor. ReleaseInterop makes the matching tb call.
	/// </summary>
	internal unsafe static ProjectWise.Interop* InitializeInterop(ProjectWise.Interop* _this)
	{
		ta((bu*)_this);
		return _this;
	}

	internal unsafe static void ReleaseInterop(ProjectWise.Interop* _this)
	{
		tb((bu*)_this);
	}

	/// <summary>
	/// Builds an empty tree header. The size word at +4 becomes 0, a node from tg(1, 0) becomes the
	/// head at +0, and that node's first two link words point at the node itself.
	/// </summary>
	internal unsafe static bz* ConstructTree(bz* _this, NativeFlagStruct* _Al)
	{
		*(int*)((nint)_this + 4) = 0;
		// The node address is written into int-sized words here and in the links, so this header
		// layout assumes 4-byte pointers.
		ca._Node* node = tg(1u, 0);
		*(int*)_this = (int)node;
		*(int*)node = (int)node;
		*(int*)((nint)node + 4) = (int)node;
		return _this;
	}

	/// <summary>
	/// Frees only the block whose address sits at offset 0, which is the head node ConstructTree
	/// stored. No other nodes are walked or freed here.
	/// </summary>
	internal unsafe static void DestroyTreeHead(bz* _this)
	{
		delete((void*)*(int*)_this);
	}

	internal unsafe static void DeallocateTreeNode(cb* param0, ca._Node* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Passes the word at offset 8 of the node to ReleaseBlock. ReleaseNodeValue does the same with
	/// the word at offset 0 of its argument.
	/// </summary>
	internal unsafe static void ReleaseNodeChild(ca._Node* _this)
	{
		ReleaseBlock((void*)*(int*)((nint)_this + 8));
	}

	internal unsafe static void ReleaseNodeValue(cc* _this)
	{
		ReleaseBlock((void*)*(int*)_this);
	}

	/// <summary>
	/// Both this destroy path and ResetAutoHandle go through ReleaseAutoHandle, so a checklist set
	/// is freed only when the holder's owner byte is set.
	/// </summary>
	internal unsafe static void DestroyAutoChklSet(aac.AutoChklSet* _this)
	{
		ReleaseAutoHandle((aac.v*)_this);
	}

	internal unsafe static void DestroyComObject(ATL.ci* _this)
	{
		tv((ATL.cm*)_this);
	}

	/// <summary>
	/// Releases whatever the holder owns, marks it as owning again, and returns the address of the
	/// now-zero handle slot at offset 4. A caller can pass that address to a native call that
	/// writes a new handle; until that happens the slot holds 0.
	/// </summary>
	internal unsafe static void** ResetAutoHandle(aac.v* _this)
	{
		ReleaseAutoHandle(_this);
		*(sbyte*)_this = 1;
		return (void**)((nint)_this + 4);
	}

	/// <summary>
	/// Starts from an all-zero begin, end and capacity-end triple so tx always sees an empty
	/// vector. The GUID, char, pointer, C-string and int constructors below follow the same pattern
	/// with their own helpers.
	/// </summary>
	internal unsafe static cj* ConstructItemVector(cj* _this, uint _Count)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
		tx(_this, _Count);
		return _this;
	}

	internal unsafe static void DestroyItemVector(cj* _this)
	{
		TidyItemVector(_this);
	}

	internal unsafe static ck* ConstructGuidVector(ck* _this, uint _Count)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
		tz(_this, _Count);
		return _this;
	}

	internal unsafe static void DestroyGuidVector(ck* _this)
	{
		TidyGuidVector(_this);
	}

	/// <summary>
	/// There is no bounds check. The address is begin plus _Pos times 16, so _Pos 3 on storage at
	/// 0x2000 gives 0x2030 whether or not three GUIDs are stored.
	/// </summary>
	internal unsafe static _GUID* GuidAt(ck* _this, uint _Pos)
	{
		return (_GUID*)((int)(_Pos * 16u) + *(int*)_this);
	}

	internal unsafe static cl* ConstructCharVector(cl* _this, uint _Count)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
		ub(_this, _Count);
		return _this;
	}

	internal unsafe static void DestroyCharVector(cl* _this)
	{
		TidyCharVector(_this);
	}

	/// <summary>
	/// Frees storage only when begin is non-zero, then zeroes all three words; a second call
	/// therefore sees begin 0 and frees nothing. These items get no per-element destruction, unlike
	/// the item-reference, aux-blob and string vectors, whose Tidy methods destroy elements first.
	/// </summary>
	internal unsafe static void TidyItemVector(cj* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	internal unsafe static void TidyGuidVector(ck* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	internal unsafe static void TidyCharVector(cl* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	internal unsafe static void DeallocateItems(NativeVectorCore* param0, _AADOC_ITEM* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Element count is the byte distance from begin to end shifted right by 4, because each GUID
	/// takes 16 bytes; 48 bytes in use give 3.
	/// </summary>
	internal unsafe static uint GuidCount(ck* _this)
	{
		return (uint)(*(int*)((nint)_this + 4) - *(int*)_this >> 4);
	}

	internal unsafe static void DeallocateGuids(NativeListCore* param0, _GUID* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Proposes a capacity for 8-byte items: the current capacity plus half of it, or 0 if that
	/// would pass 536870911 (uint.MaxValue / 8). The result is never below _Count. Capacity 10
	/// asked for 11 gives 15; capacity 0 asked for 1 gives 1.
	/// </summary>
	internal unsafe static uint GrowItemCapacity(cj* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 3);
		uint num2 = num >> 1;
		uint num3;
		// Written as a subtraction so the overflow test cannot itself wrap: 536870911 - num2 is
		// compared with num instead of adding the two first.
		if (536870911u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// Same growth rule for 16-byte GUIDs, with 268435455 (uint.MaxValue / 16) as the ceiling;
	/// capacity 8 proposes 12.
	/// </summary>
	internal unsafe static uint GrowGuidCapacity(ck* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 4);
		uint num2 = num >> 1;
		uint num3;
		if (268435455u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// Same rule for 2-byte characters, with ceiling 2147483647 (uint.MaxValue / 2). Capacity 20
	/// proposes 30, and a request for 40 returns 40.
	/// </summary>
	internal unsafe static uint GrowCharCapacity(cl* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 1);
		uint num2 = num >> 1;
		uint num3;
		if (2147483647u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// The default _Nonscalar_ptr_iterator_tag and the 0 argument select the vd overload; FillGuids
	/// does the same with ve.
	/// </summary>
	internal unsafe static void FillItems(_AADOC_ITEM* _First, uint _Count, _AADOC_ITEM* _Pval, NativeVectorCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		vd(_First, _Count, _Pval, _Al, 0, param4);
	}

	internal unsafe static void FillGuids(_GUID* _First, uint _Count, _GUID* _Pval, NativeListCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		ve(_First, _Count, _Pval, _Al, 0, param4);
	}

	/// <summary>
	/// Selects the scalar-tag overload, which moves all characters in a single memmove.
	/// </summary>
	internal unsafe static char* MoveChars(char* _First, char* _Last, char* _Dest)
	{
		_Scalar_ptr_iterator_tag param3 = default(_Scalar_ptr_iterator_tag);
		return MoveChars(_First, _Last, _Dest, param3);
	}

	/// <summary>
	/// The object at offset 12 of the vector is passed as _Al; every range helper for these vectors
	/// uses that same offset.
	/// </summary>
	internal unsafe static _AADOC_ITEM* MoveItems(cj* _this, _AADOC_ITEM* _First, _AADOC_ITEM* _Last, _AADOC_ITEM* _Ptr)
	{
		return CopyItems(_First, _Last, _Ptr, (NativeVectorCore*)((nint)_this + 12));
	}

	internal unsafe static _GUID* MoveGuids(ck* _this, _GUID* _First, _GUID* _Last, _GUID* _Ptr)
	{
		return CopyGuids(_First, _Last, _Ptr, (NativeListCore*)((nint)_this + 12));
	}

	internal unsafe static char* MoveCharRange(cl* _this, char* _First, char* _Last, char* _Ptr)
	{
		return CopyCharRange(_First, _Last, _Ptr, (NativeEmptyRecord*)((nint)_this + 12));
	}

	/// <summary>
	/// The byte count is the span rounded down to whole characters, so an 11-byte span moves 5
	/// characters, 10 bytes. The return value is the slot after the copied block, so copies can be
	/// chained.
	/// </summary>
	internal unsafe static char* MoveChars(char* _First, char* _Last, char* _Dest, _Scalar_ptr_iterator_tag param3)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 1) * 2);
		memmove(_Dest, _First, num);
		return (char*)((nint)_Dest + (int)num);
	}

	internal unsafe static _AADOC_ITEM* CopyItems(_AADOC_ITEM* _First, _AADOC_ITEM* _Last, _AADOC_ITEM* _Dest, NativeVectorCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return vk(_First, _Last, _Dest, _Al, 0, param4);
	}

	internal unsafe static _GUID* CopyGuids(_GUID* _First, _GUID* _Last, _GUID* _Dest, NativeListCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return vl(_First, _Last, _Dest, _Al, 0, param4);
	}

	/// <summary>
	/// Same count as the scalar MoveChars, but the end pointer is derived from memmove's return
	/// value, which is the destination.
	/// </summary>
	internal unsafe static char* CopyCharRange(char* _First, char* _Last, char* _Dest, NativeEmptyRecord* _Al)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 1) * 2);
		return (char*)((nint)memmove(_Dest, _First, num) + (int)num);
	}

	/// <summary>
	/// ConstructItem and ConstructGuid pass the allocator, destination and source unchanged to vm
	/// and vn.
	/// </summary>
	internal unsafe static void ConstructItem(NativeVectorCore* _Alval, _AADOC_ITEM* _Pdest, _AADOC_ITEM* _Src)
	{
		vm(_Alval, _Pdest, _Src);
	}

	internal unsafe static void ConstructGuid(NativeListCore* _Alval, _GUID* _Pdest, _GUID* _Src)
	{
		vn(_Alval, _Pdest, _Src);
	}

	/// <summary>
	/// Empty two-argument overload. When the construct helpers' finally blocks call it after a
	/// failed copy, no memory is released.
	/// </summary>
	internal unsafe static void delete(void* ptr, void* param1)
	{
	}

	/// <summary>
	/// Byte 0 is the owner flag and the word at 4 is the checklist-set handle. The handle reaches
	/// aaApi_FreeChklSet only while the flag is set, and the flag is cleared at the same time. The
	/// handle word is zeroed in every case, so a holder that does not own its handle simply forgets
	/// it.
	/// </summary>
	internal unsafe static void ReleaseAutoHandle(aac.v* _this)
	{
		if (*(byte*)_this != 0)
		{
			aaApi_FreeChklSet((void*)*(int*)((nint)_this + 4));
			*(sbyte*)_this = 0;
		}
		*(int*)((nint)_this + 4) = 0;
	}

	/// <summary>
	/// The owner flag follows the handle: 1 for any non-null handle and 0 for null, so wrapping a
	/// null handle never leads ReleaseAutoHandle to free anything.
	/// </summary>
	internal unsafe static aac.AutoChklSet* ConstructAutoChklSet(aac.AutoChklSet* _this, void* handle)
	{
		int num;
		if (handle == null)
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		int ownsHandle = num;
		*(sbyte*)_this = (sbyte)ownsHandle;
		*(int*)((nint)_this + 4) = (int)handle;
		return _this;
	}

	/// <summary>
	/// Marshal.StructureToPtr writes the 16 bytes of mg to ng. Passing false means the previous
	/// contents at ng are overwritten without being released first.
	/// </summary>
	internal unsafe static void CopyGuidToNative(ref Guid mg, _GUID* ng)
	{
		IntPtr ptr = new IntPtr(ng);
		Marshal.StructureToPtr<Guid>(mg, ptr, false);
	}

	internal unsafe static ref Guid GuidReference(_GUID* ng)
	{
		return ref GuidAt(ng);
	}

	/// <summary>
	/// Forwards to AssignCString, which measures the zero-terminated text before assigning it.
	/// </summary>
	internal unsafe static NativeSizedStruct* AssignWideString(NativeSizedStruct* _this, char* _Ptr)
	{
		return AssignCString(_this, _Ptr);
	}

	/// <summary>
	/// Forwards to MoveConstructNodeValue, so constructing a node value moves ownership of its word
	/// out of _Src.
	/// </summary>
	internal unsafe static void ConstructNodeValue(NativeFlagStruct* _Alval, cc* _Pdest, cc* _Src)
	{
		MoveConstructNodeValue(_Alval, _Pdest, _Src);
	}

	/// <summary>
	/// Transfers one owned word: the value is read from _Val, the source is zeroed, then the value
	/// is written to _Ptr. Because of that order, a call with _Ptr equal to _Val still ends holding
	/// the value. A null _Ptr skips the transfer and leaves the source untouched.
	/// </summary>
	internal unsafe static void MoveConstructNodeValue(NativeFlagStruct* _this, cc* _Ptr, cc* _Val)
	{
		cc* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			int value = *(int*)_Val;
			*(int*)_Val = 0;
			*(int*)_Ptr = value;
			constructed = true;
		}
		finally
		{
			// Only an exception thrown before the flag is set reaches this branch, and the
			// two-argument delete it calls does nothing.
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// True when _Ptr points into the characters held: at or after the address from akt and before
	/// that address plus twice the character count stored at +16. With a buffer at 0x1000 and count
	/// 5, 0x1008 is inside and 0x100A is outside. A null pointer is always outside.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsPointerInStringBuffer(NativeSizedStruct* _this, char* _Ptr)
	{
		if (_Ptr != null && (nuint)_Ptr >= (nuint)akt(_this) && (nuint)(*(int*)((nint)_this + 16) * 2 + (nint)akt(_this)) > (nuint)_Ptr)
		{
			return true;
		}
		return false;
	}

	/// <summary>
	/// Counts wide characters up to, but not including, the first zero. An empty string yields 0
	/// without entering the loop, and abc stops at the fourth slot and returns 3. Nothing limits
	/// the scan, so the input must be terminated.
	/// </summary>
	internal unsafe static uint WideStringLength(char* _First)
	{
		char* ptr = _First;
		if (*(short*)_First != 0)
		{
			do
			{
				ptr++;
			}
			while (*(short*)ptr != 0);
		}
		return (uint)(ptr - _First);
	}

	/// <summary>
	/// The length passed to sp comes from WideStringLength and so leaves out the terminator.
	/// </summary>
	internal unsafe static NativeSizedStruct* AssignCString(NativeSizedStruct* _this, char* _Ptr)
	{
		return sp(_this, _Ptr, WideStringLength(_Ptr));
	}

	internal unsafe static char* GetStringPointer(NativeSizedStruct* _this)
	{
		return sr(_this);
	}

	internal unsafe static cv* ConstructPointerVector(cv* _this, uint _Count)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
		wf(_this, _Count);
		return _this;
	}

	internal unsafe static void DestroyPointerVector(cv* _this)
	{
		TidyPointerVector(_this);
	}

	internal unsafe static cy* ConstructCStringVector(cy* _this, uint _Count)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
		wn(_this, _Count);
		return _this;
	}

	internal unsafe static void DestroyCStringVector(cy* _this)
	{
		TidyCStringVector(_this);
	}

	/// <summary>
	/// Both destroy helpers here hand the whole vector to wp and wq; they have no local Tidy
	/// counterpart.
	/// </summary>
	internal unsafe static void DestroyBufferVector(cz* _this)
	{
		wp(_this);
	}

	internal unsafe static void DestroyHandleVector(da* _this)
	{
		wq(_this);
	}

	/// <summary>
	/// Frees only the pointer array. The objects the stored pointers refer to are not released
	/// here.
	/// </summary>
	internal unsafe static void TidyPointerVector(cv* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	/// <summary>
	/// Like TidyPointerVector, this frees only the array of char pointers; the strings they point
	/// to stay allocated.
	/// </summary>
	internal unsafe static void TidyCStringVector(cy* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	/// <summary>
	/// Growth rule for 4-byte slots, with ceiling 1073741823 (uint.MaxValue / 4); capacity 6
	/// proposes 9.
	/// </summary>
	internal unsafe static uint GrowPointerCapacity(cv* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 2);
		uint num2 = num >> 1;
		uint num3;
		if (1073741823u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DeallocatePointers(NativeMapCore* param0, void** _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	internal unsafe static void DeallocateCStrings(NativeSetCore* param0, char** _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Same 4-byte rule and ceiling as GrowPointerCapacity, applied to the C-string pointer vector.
	/// </summary>
	internal unsafe static uint GrowCStringCapacity(cy* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 2);
		uint num2 = num >> 1;
		uint num3;
		if (1073741823u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// Selects the scalar-tag overload so a pointer array is moved in one memmove.
	/// </summary>
	internal unsafe static void** MovePointers(void** _First, void** _Last, void** _Dest)
	{
		_Scalar_ptr_iterator_tag param3 = default(_Scalar_ptr_iterator_tag);
		return MovePointers(_First, _Last, _Dest, param3);
	}

	internal unsafe static void** MovePointerRange(cv* _this, void** _First, void** _Last, void** _Ptr)
	{
		return CopyPointerRange(_First, _Last, _Ptr, (NativeMapCore*)((nint)_this + 12));
	}

	internal unsafe static char** MoveCStrings(char** _First, char** _Last, char** _Dest)
	{
		_Scalar_ptr_iterator_tag param3 = default(_Scalar_ptr_iterator_tag);
		return MoveCStrings(_First, _Last, _Dest, param3);
	}

	internal unsafe static char** MoveCStringRange(cy* _this, char** _First, char** _Last, char** _Ptr)
	{
		return CopyCStringRange(_First, _Last, _Ptr, (NativeSetCore*)((nint)_this + 12));
	}

	/// <summary>
	/// The byte count is rounded down to whole 4-byte slots, so a 12-byte span copies 3 pointers.
	/// The slot after the last one written is returned.
	/// </summary>
	internal unsafe static void** MovePointers(void** _First, void** _Last, void** _Dest, _Scalar_ptr_iterator_tag param3)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
		memmove(_Dest, _First, num);
		return (void**)((nint)_Dest + (int)num);
	}

	internal unsafe static void** CopyPointerRange(void** _First, void** _Last, void** _Dest, NativeMapCore* _Al)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
		return (void**)((nint)memmove(_Dest, _First, num) + (int)num);
	}

	internal unsafe static char** MoveCStrings(char** _First, char** _Last, char** _Dest, _Scalar_ptr_iterator_tag param3)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
		memmove(_Dest, _First, num);
		return (char**)((nint)_Dest + (int)num);
	}

	internal unsafe static char** CopyCStringRange(char** _First, char** _Last, char** _Dest, NativeSetCore* _Al)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
		return (char**)((nint)memmove(_Dest, _First, num) + (int)num);
	}

	/// <summary>
	/// Returns the negation of HasIntIdValue on the value-type id, marshalled as a one-byte bool.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasNoIntId(ProjectWise.ProjectId o)
	{
		return !o.HasIntIdValue;
	}

	internal unsafe static di* ConstructIntVector(di* _this, uint _Count)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
		xo(_this, _Count);
		return _this;
	}

	internal unsafe static void DestroyIntVector(di* _this)
	{
		TidyIntVector(_this);
	}

	/// <summary>
	/// Unchecked address arithmetic like GuidAt, with a 4-byte stride: position 2 is begin + 8.
	/// </summary>
	internal unsafe static int* IntAt(di* _this, uint _Pos)
	{
		return (int*)((int)(_Pos * 4u) + *(int*)_this);
	}

	internal unsafe static void TidyIntVector(di* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	/// <summary>
	/// The byte span shifted right by 2, so a vector using 20 bytes reports 5 ints.
	/// </summary>
	internal unsafe static uint IntCount(di* _this)
	{
		return (uint)(*(int*)((nint)_this + 4) - *(int*)_this >> 2);
	}

	internal unsafe static void DeallocateInts(NativeQueueCore* param0, int* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Same growth rule for 4-byte ints, with ceiling uint.MaxValue / 4.
	/// </summary>
	internal unsafe static uint GrowIntCapacity(di* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 2);
		uint num2 = num >> 1;
		uint num3;
		if (1073741823u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static int* MoveInts(int* _First, int* _Last, int* _Dest)
	{
		_Scalar_ptr_iterator_tag param3 = default(_Scalar_ptr_iterator_tag);
		return MoveInts(_First, _Last, _Dest, param3);
	}

	internal unsafe static int* MoveIntRange(di* _this, int* _First, int* _Last, int* _Ptr)
	{
		return CopyIntRange(_First, _Last, _Ptr, (NativeQueueCore*)((nint)_this + 12));
	}

	/// <summary>
	/// Linear search that returns _Last when the value is absent and _First for an empty range, so
	/// a result equal to _Last means not found. The target is read once, before the scan. Searching
	/// for 7 in {3, 7, 9} stops at the second element.
	/// </summary>
	internal unsafe static int* FindInt(int* _First, int* _Last, int* _Val)
	{
		if (_First != _Last)
		{
			int num = *_Val;
			while (*_First != num)
			{
				_First++;
				if (_First == _Last)
				{
					break;
				}
			}
		}
		return _First;
	}

	/// <summary>
	/// Same contract as FindInt for 16-byte GUIDs, stepping 16 bytes at a time and using
	/// IsEqualGUID, which returns 1 on a match.
	/// </summary>
	internal unsafe static _GUID* FindGuid(_GUID* _First, _GUID* _Last, _GUID* _Val)
	{
		if (_First != _Last)
		{
			while (IsEqualGUID(_First, _Val) == 0)
			{
				_First = (_GUID*)((nint)_First + 16);
				if (_First == _Last)
				{
					break;
				}
			}
		}
		return _First;
	}

	internal unsafe static int* MoveInts(int* _First, int* _Last, int* _Dest, _Scalar_ptr_iterator_tag param3)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
		memmove(_Dest, _First, num);
		return (int*)((nint)_Dest + (int)num);
	}

	internal unsafe static int* CopyIntRange(int* _First, int* _Last, int* _Dest, NativeQueueCore* _Al)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
		return (int*)((nint)memmove(_Dest, _First, num) + (int)num);
	}

	/// <summary>
	/// Compares the two GUIDs byte by byte and returns 1 only when all 16 bytes match, otherwise 0.
	/// </summary>
	internal unsafe static int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
	{
		uint num = 16u;
		_GUID* ptr = rguid2;
		byte b = *(byte*)rguid1;
		byte b2 = *(byte*)rguid2;
		// If the first byte of rguid1 is smaller, the result is 0 at once. Otherwise the loop runs
		// while the pair is equal, since b >= b2 together with b <= b2 means b == b2.
		if (b >= b2)
		{
			// The distance between the two GUIDs lets one moving pointer read both: ptr walks
			// rguid2, and num2 + ptr reaches the matching byte of rguid1.
			int num2 = (int)((nint)rguid1 - (nint)rguid2);
			while (b <= b2)
			{
				// num counts bytes not yet confirmed, so reaching 1 inside the loop means the 16th
				// pair was equal. For identical GUIDs, 15 steps take num from 16 to 1 and the
				// method returns 1.
				if (num == 1)
				{
					return 1;
				}
				num--;
				ptr = (_GUID*)((nint)ptr + 1);
				b = *(byte*)(num2 + (nint)ptr);
				b2 = *(byte*)ptr;
				// A smaller byte on the rguid1 side breaks out, and a larger one fails the loop
				// test. Both end in 0, so the direction of a difference never changes the result.
				if (b < b2)
				{
					break;
				}
			}
		}
		return 0;
	}

	/// <summary>
	/// Stores a GCHandle for callback in the context's first word. The handle keeps the delegate
	/// reachable while native code holds the context, and stays allocated until
	/// ReleaseSearchCallback frees it.
	/// </summary>
	internal unsafe static ProjectWise.FindItemsContext* BindSearchCallback(ProjectWise.FindItemsContext* _this, ProjectWise.Query.OnSearchRowDelegate callback)
	{
		AllocateCallbackHandle((dx*)_this, callback);
		return _this;
	}

	/// <summary>
	/// Native callback shape: userData carries the FindItemsContext pointer given to the search,
	/// and the delegate's return value is passed back unchanged.
	/// </summary>
	internal unsafe static int SearchRowTrampoline(uint dwReason, _FINDDOC_RESULT* result, void* userData)
	{
		return InvokeSearchCallback((ProjectWise.FindItemsContext*)userData, dwReason, result);
	}

	/// <summary>
	/// Turns one native result row into an object array and passes it, with dwReason cast to
	/// CallbackReason, to the delegate held by the context.
	/// </summary>
	internal unsafe static int InvokeSearchCallback(ProjectWise.FindItemsContext* _this, uint dwReason, _FINDDOC_RESULT* result)
	{
		List<object> lst = null;
		// A null row is passed on as a null array, not an empty one, and yf is called only when a
		// row is present.
		if (result != null)
		{
			lst = yf(result);
		}
		ProjectWise.Query.OnSearchRowDelegate onSearchRowDelegate = GetCallbackTarget((dx*)_this);
		object[] lstData;
		// A null list returned by yf is also passed on as null.
		if (null != lst)
		{
			lstData = lst.ToArray();
		}
		else
		{
			lstData = null;
		}
		return onSearchRowDelegate((ProjectWise.Query.CallbackReason)(int)dwReason, lstData);
	}

	internal unsafe static void ReleaseSearchCallback(ProjectWise.FindItemsContext* _this)
	{
		FreeCallbackHandle((dx*)_this);
	}

	internal static object[] ToObjectArray(List<object> lst)
	{
		return lst.ToArray();
	}

	/// <summary>
	/// Fills a blob at fixed byte offsets: +116 gets the blob's own address plus 100, +124 the
	/// property id, +120 the value vq returns for the name and the string record at +72, and +128
	/// the data type. Because +116 points into the blob itself, a byte-for-byte copy would still
	/// point at the original.
	/// </summary>
	internal unsafe static void InitItemReferenceBlob(ProjectWise.ItemReferenceBlob* _this, int mPropertyId, string mPropertyName, int mDataType)
	{
		*(int*)((nint)_this + 116) = (int)((nint)_this + 100);
		*(int*)((nint)_this + 124) = mPropertyId;
		*(int*)((nint)_this + 120) = (int)vq(mPropertyName, (NativeSizedStruct*)((nint)_this + 72));
		*(int*)((nint)_this + 128) = mDataType;
	}

	/// <summary>
	/// Works on the member at offset 80: zn runs first, then DestroyNarrowBuffer on the same
	/// address.
	/// </summary>
	internal unsafe static void ReleaseBlobHolder(du* _this)
	{
		du* ptr = (du*)((nint)_this + 80);
		zn(ptr);
		DestroyNarrowBuffer((q*)ptr);
	}

	/// <summary>
	/// Appends a copy of *_Val and handles a _Val that points into this vector. Because xs may move
	/// the elements, the position is saved as an index before growth, and the source address is
	/// rebuilt from the new begin afterwards.
	/// </summary>
	internal unsafe static void PushInt32(di* _this, int* _Val)
	{
		if (IsInsideIntVector(_this, _Val))
		{
			// Example: begin 0x2000 and _Val 0x2008 give index 2; if xs moves storage to 0x3000,
			// the value is then read from 0x3008.
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 2);
			// end equal to capacity-end means no free slot is left, so room for one more element
			// is requested before anything is written.
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				xs(_this, 1u);
			}
			ConstructIntValue((NativeQueueCore*)((nint)_this + 12), (int*)*(int*)((nint)_this + 4), (int*)((int)(num * 4u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 4;
		}
		else
		{
			// A source outside the vector needs no index, because growing this vector cannot move
			// it.
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				xs(_this, 1u);
			}
			PlaceInt((int*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 4;
		}
	}

	/// <summary>
	/// Same aliasing-aware append for 8-byte doubles, with aab as the growth call and
	/// ConstructDouble doing the write in both branches.
	/// </summary>
	internal unsafe static void PushDouble(dw* _this, double* _Val)
	{
		if (IsInsideDoubleVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 3);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aab(_this, 1u);
			}
			ConstructDouble((NativePairCore*)((nint)_this + 12), (double*)*(int*)((nint)_this + 4), (double*)((int)(num * 8u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 8;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aab(_this, 1u);
			}
			ConstructDouble((NativePairCore*)((nint)_this + 12), (double*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 8;
		}
	}

	/// <summary>
	/// Byte span shifted right by 3; 40 bytes hold 5 doubles.
	/// </summary>
	internal unsafe static uint DoubleCount(dw* _this)
	{
		return (uint)(*(int*)((nint)_this + 4) - *(int*)_this >> 3);
	}

	/// <summary>
	/// Unchecked address arithmetic: position 4 is begin + 32.
	/// </summary>
	internal unsafe static double* DoubleAt(dw* _this, uint _Pos)
	{
		return (double*)((int)(_Pos * 8u) + *(int*)_this);
	}

	/// <summary>
	/// Same flow as PushDouble. Only the writers differ: ConstructDoubleValue for an aliased source
	/// and PlaceDouble for any other.
	/// </summary>
	internal unsafe static void PushDoubleCopy(dw* _this, double* _Val)
	{
		if (IsInsideDoubleVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 3);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aab(_this, 1u);
			}
			ConstructDoubleValue((NativePairCore*)((nint)_this + 12), (double*)*(int*)((nint)_this + 4), (double*)((int)(num * 8u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 8;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aab(_this, 1u);
			}
			PlaceDouble((double*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 8;
		}
	}

	/// <summary>
	/// Aliasing-aware append for 16-byte GUIDs. The index is the byte offset shifted right by 4,
	/// and vn writes the copy in both branches.
	/// </summary>
	internal unsafe static void PushGuid(ck* _this, _GUID* _Val)
	{
		if (IsInsideGuidVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 4);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				ui(_this, 1u);
			}
			vn((NativeListCore*)((nint)_this + 12), (_GUID*)*(int*)((nint)_this + 4), (_GUID*)((int)(num * 16u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 16;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				ui(_this, 1u);
			}
			vn((NativeListCore*)((nint)_this + 12), (_GUID*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 16;
		}
	}

	/// <summary>
	/// Allocates a normal, unpinned GCHandle and stores its value as an int in the first word. The
	/// delegate stays alive until FreeCallbackHandle runs.
	/// </summary>
	internal unsafe static dx* AllocateCallbackHandle(dx* _this, ProjectWise.Query.OnSearchRowDelegate t)
	{
		IntPtr ptr = (IntPtr)GCHandle.Alloc(t);
		*(int*)_this = (int)ptr.ToPointer();
		return _this;
	}

	/// <summary>
	/// Frees the handle and zeroes the word, so the context no longer refers to the delegate.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeCallbackHandle(dx* _this)
	{
		IntPtr ptr = new IntPtr(*(int*)_this);
		((GCHandle)ptr).Free();
		*(int*)_this = 0;
	}

	/// <summary>
	/// Rebuilds the GCHandle from the stored word and casts its Target to the delegate type. The
	/// word must still hold a live handle from AllocateCallbackHandle.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static ProjectWise.Query.OnSearchRowDelegate GetCallbackTarget(dx* _this)
	{
		IntPtr ptr = new IntPtr(*(int*)_this);
		GCHandle gCHandle = (GCHandle)ptr;
		return (ProjectWise.Query.OnSearchRowDelegate)gCHandle.Target;
	}

	internal unsafe static void ReleaseItemReferencePointer(NativeStd.tr1.dy* _this)
	{
		ReleaseItemReferenceCount((NativeStd.tr1.el*)_this);
	}

	/// <summary>
	/// The first word is the blob pointer. The word at offset 4 is the count block that
	/// ReleaseItemReferenceCount and SwapItemReferencePointers work on.
	/// </summary>
	internal unsafe static ProjectWise.ItemReferenceBlob* GetItemReferenceBlob(NativeStd.tr1.dy* _this)
	{
		return (ProjectWise.ItemReferenceBlob*)*(int*)_this;
	}

	internal unsafe static void DestroyItemReferenceVector(dt* _this)
	{
		TidyItemReferenceVector(_this);
	}

	/// <summary>
	/// Aliasing-aware append for 8-byte shared pointers, grown through aag. A source inside the
	/// vector is re-found by index and copied through ConstructItemReferencePointer, any other
	/// through PlaceItemReferencePointer; both end in CopyConstructItemReferencePointer.
	/// </summary>
	internal unsafe static void PushSharedPointer(dt* _this, NativeStd.tr1.dy* _Val)
	{
		if (IsInsideItemReferenceVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 3);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aag(_this, 1u);
			}
			ConstructItemReferencePointer((NativeStackCore*)((nint)_this + 12), (NativeStd.tr1.dy*)*(int*)((nint)_this + 4), (NativeStd.tr1.dy*)((int)(num * 8u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 8;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aag(_this, 1u);
			}
			PlaceItemReferencePointer((NativeStd.tr1.dy*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 8;
		}
	}

	internal unsafe static void DestroyPropertyReferenceVector(dr* _this)
	{
		TidyPropertyReferenceVector(_this);
	}

	/// <summary>
	/// Same pattern for 16-byte property references: aaj grows the vector, adm writes an aliased
	/// source and ady any other.
	/// </summary>
	internal unsafe static void PushPropertyReference(dr* _this, _ItemPropertyReference* _Val)
	{
		if (IsInsidePropertyReferenceVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 4);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aaj(_this, 1u);
			}
			adm((NativeDequeCore*)((nint)_this + 12), (_ItemPropertyReference*)*(int*)((nint)_this + 4), (_ItemPropertyReference*)((int)(num * 16u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 16;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aaj(_this, 1u);
			}
			ady((_ItemPropertyReference*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 16;
		}
	}

	internal unsafe static void ReleaseAuxParameterPointer(NativeStd.tr1.dz* _this)
	{
		ReleaseAuxParameterCount((NativeStd.tr1.em*)_this);
	}

	internal unsafe static void DestroyAuxParameterBlobVector(dq* _this)
	{
		TidyAuxParameterBlobVector(_this);
	}

	/// <summary>
	/// Aux-blob counterpart of PushSharedPointer, growing through aan and copying through the
	/// aux-parameter pointer constructors.
	/// </summary>
	internal unsafe static void PushAuxParameterBlob(dq* _this, NativeStd.tr1.dz* _Val)
	{
		if (IsInsideAuxParameterBlobVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 3);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aan(_this, 1u);
			}
			ConstructAuxParameterPointer((NativeStringCore*)((nint)_this + 12), (NativeStd.tr1.dz*)*(int*)((nint)_this + 4), (NativeStd.tr1.dz*)((int)(num * 8u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 8;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aan(_this, 1u);
			}
			PlaceAuxParameterPointer((NativeStd.tr1.dz*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 8;
		}
	}

	internal unsafe static void DestroyAuxParameterVector(dp* _this)
	{
		TidyAuxParameterVector(_this);
	}

	/// <summary>
	/// Aux-parameter counterpart for 16-byte elements, growing through aaq and writing with ado or
	/// aea.
	/// </summary>
	internal unsafe static void PushAuxParameter(dp* _this, _AuxParameter* _Val)
	{
		if (IsInsideAuxParameterVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 4);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aaq(_this, 1u);
			}
			ado((NativeBitsetCore*)((nint)_this + 12), (_AuxParameter*)*(int*)((nint)_this + 4), (_AuxParameter*)((int)(num * 16u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 16;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				aaq(_this, 1u);
			}
			aea((_AuxParameter*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 16;
		}
	}

	internal unsafe static void TidyStreamHolder(ea* _this)
	{
		aas(_this);
	}

	/// <summary>
	/// Returns the 16-bit value at the read position, or ushort.MaxValue when none is available.
	/// The word at +60 is a high-water mark, and the flag word at +64 controls whether the readable
	/// area may be extended.
	/// </summary>
	internal unsafe static ushort ReadUInt16Value(eb* _this)
	{
		n* buffer = (n*)_this;
		// With no read pointer at all there is nothing to read.
		if (GetReadPointer(buffer) == null)
		{
			return ushort.MaxValue;
		}
		// Fast path: data is still left between the read pointer and the read end.
		if ((nuint)GetReadPointer(buffer) < (nuint)GetReadEnd(buffer))
		{
			return *(ushort*)GetReadPointer(buffer);
		}
		// Extension is considered only when bit 4 of the flags is clear and a write pointer
		// exists.
		if ((*(int*)((nint)_this + 64) & 4) == 0 && GetWritePointer(buffer) != null)
		{
			// Goes on when the writer has moved past the reader, or when the high-water mark is
			// already beyond the read position.
			if ((nuint)GetWritePointer(buffer) > (nuint)GetReadPointer(buffer) || !((uint)*(int*)((nint)_this + 60) <= (nuint)GetReadPointer(buffer)))
			{
				// Raises the mark to the write pointer when it lags, leaving the larger of the
				// two. With mark 0x1010, write 0x1018 and read 0x1014, the mark becomes 0x1018.
				if (!((uint)*(int*)((nint)_this + 60) >= (nuint)GetWritePointer(buffer)))
				{
					*(int*)((nint)_this + 60) = (int)GetWritePointer(buffer);
				}
				// Resets the read area to start at the buffer start, keep the current read
				// position and end at the mark, after which the value at the read position can be
				// returned.
				SetReadArea(buffer, GetBufferBegin(buffer), GetReadPointer(buffer), (char*)*(int*)((nint)_this + 60));
				return *(ushort*)GetReadPointer(buffer);
			}
		}
		return ushort.MaxValue;
	}

	/// <summary>
	/// Half-open test against the used range: true only when begin &lt;= _Ptr &lt; end, so spare
	/// capacity beyond end counts as outside. The same check is repeated below for each element
	/// type.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideIntVector(di* _this, int* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideDoubleVector(dw* _this, double* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideGuidVector(ck* _this, _GUID* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	/// <summary>
	/// A non-zero count block at offset 4 is handed to afg; an empty pointer, which holds 0 there,
	/// is skipped.
	/// </summary>
	internal unsafe static void ReleaseItemReferenceCount(NativeStd.tr1.el* _this)
	{
		uint num = (uint)*(int*)((nint)_this + 4);
		if (num != 0)
		{
			afg(num);
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideItemReferenceVector(dt* _this, NativeStd.tr1.dy* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	/// <summary>
	/// Elements are released through DestroyItemReferences before their block is freed, because
	/// each release reads the element's count word from that block.
	/// </summary>
	internal unsafe static void TidyItemReferenceVector(dt* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			DestroyItemReferences((NativeStd.tr1.dy*)*(int*)_this, (NativeStd.tr1.dy*)*(int*)((nint)_this + 4), (NativeStackCore*)((nint)_this + 12));
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsidePropertyReferenceVector(dr* _this, _ItemPropertyReference* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	internal unsafe static void TidyPropertyReferenceVector(dr* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	internal unsafe static void ReleaseAuxParameterCount(NativeStd.tr1.em* _this)
	{
		uint num = (uint)*(int*)((nint)_this + 4);
		if (num != 0)
		{
			afg(num);
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideAuxParameterBlobVector(dq* _this, NativeStd.tr1.dz* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	internal unsafe static void TidyAuxParameterBlobVector(dq* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			DestroyAuxParameterBlobs((NativeStd.tr1.dz*)*(int*)_this, (NativeStd.tr1.dz*)*(int*)((nint)_this + 4), (NativeStringCore*)((nint)_this + 12));
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideAuxParameterVector(dp* _this, _AuxParameter* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	internal unsafe static void TidyAuxParameterVector(dp* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	/// <summary>
	/// Bit 0 of the flags at +64 marks a buffer this object owns, and only then is the buffer start
	/// freed. The read and write areas and the mark at +60 are cleared, and &amp;= -2 clears only
	/// bit 0, so flags 5 become 4.
	/// </summary>
	internal unsafe static void ResetStreamBuffer(eb* _this)
	{
		n* buffer = (n*)_this;
		if ((*(int*)((nint)_this + 64) & 1) != 0)
		{
			delete(GetBufferBegin(buffer));
		}
		SetReadArea(buffer, null, null, null);
		SetWriteArea(buffer, null, null);
		*(int*)((nint)_this + 60) = 0;
		*(int*)((nint)_this + 64) &= -2;
	}

	/// <summary>
	/// Same sq-then-sp order as CopyConstructString, but the source is a character pointer with an
	/// explicit count.
	/// </summary>
	[SpecialName]
	internal unsafe static NativeSizedStruct* ConstructStringFromChars(NativeSizedStruct* _Rec, char* _Ptr, uint _Count)
	{
		sq(_Rec, false, 0u);
		sp(_Rec, _Ptr, _Count);
		return _Rec;
	}

	/// <summary>
	/// Destroys the records in [_First, _Last) with the object at offset 12 as _Al. No storage is
	/// freed here.
	/// </summary>
	internal unsafe static void DestroyStringRange(dv* _this, NativeSizedStruct* _First, NativeSizedStruct* _Last)
	{
		DestroyStrings(_First, _Last, (NativeValarrayCore*)((nint)_this + 12));
	}

	/// <summary>
	/// String records are 28 bytes, so this helper divides where the others shift. The ceiling
	/// 153391689 is uint.MaxValue / 28 rounded down. 280 bytes of capacity is 10 records, so 15 is
	/// proposed.
	/// </summary>
	internal unsafe static uint GrowStringCapacity(dv* _this, uint _Count)
	{
		uint num = (uint)((*(int*)((nint)_this + 8) - *(int*)_this) / 28);
		uint num2 = num >> 1;
		uint num3;
		if (153391689u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// Growth for 8-byte doubles with ceiling uint.MaxValue / 8; capacity 4 proposes 6.
	/// </summary>
	internal unsafe static uint GrowDoubleCapacity(dw* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 3);
		uint num2 = num >> 1;
		uint num3;
		if (536870911u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DestroyItemReferenceRange(dt* _this, NativeStd.tr1.dy* _First, NativeStd.tr1.dy* _Last)
	{
		DestroyItemReferences(_First, _Last, (NativeStackCore*)((nint)_this + 12));
	}

	/// <summary>
	/// Same 8-byte growth rule, applied to shared-pointer elements.
	/// </summary>
	internal unsafe static uint GrowItemReferenceCapacity(dt* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 3);
		uint num2 = num >> 1;
		uint num3;
		if (536870911u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DeallocateItemReferences(NativeStackCore* param0, NativeStd.tr1.dy* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Growth for 16-byte property references, with ceiling uint.MaxValue / 16.
	/// </summary>
	internal unsafe static uint GrowPropertyReferenceCapacity(dr* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 4);
		uint num2 = num >> 1;
		uint num3;
		if (268435455u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DeallocatePropertyReferences(NativeDequeCore* param0, _ItemPropertyReference* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	internal unsafe static void DestroyAuxParameterBlobRange(dq* _this, NativeStd.tr1.dz* _First, NativeStd.tr1.dz* _Last)
	{
		DestroyAuxParameterBlobs(_First, _Last, (NativeStringCore*)((nint)_this + 12));
	}

	internal unsafe static uint GrowAuxParameterBlobCapacity(dq* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 3);
		uint num2 = num >> 1;
		uint num3;
		if (536870911u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DeallocateAuxParameterBlobs(NativeStringCore* param0, NativeStd.tr1.dz* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Growth for 16-byte aux parameters, with the same ceiling as the property-reference vector.
	/// </summary>
	internal unsafe static uint GrowAuxParameterCapacity(dp* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 4);
		uint num2 = num >> 1;
		uint num3;
		if (268435455u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DeallocateAuxParameters(NativeBitsetCore* param0, _AuxParameter* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	/// <summary>
	/// Builds flags from _Mode bit by bit: 4 when bit 1 is clear, 2 when bit 2 is clear, 8 when bit
	/// 8 is set, 16 when bit 4 is set. _Mode 3 gives 0, 1 gives 2, 0 gives 6 and 10 gives 12.
	/// </summary>
	internal unsafe static int ComputeOpenMode(eb* _this, int _Mode)
	{
		int num = 0;
		if ((_Mode & 1) == 0)
		{
			num = 4;
		}
		if ((_Mode & 2) == 0)
		{
			num |= 2;
		}
		if ((_Mode & 8) != 0)
		{
			num |= 8;
		}
		if ((_Mode & 4) != 0)
		{
			num |= 16;
		}
		return num;
	}

	internal unsafe static void DeallocateStrings(NativeValarrayCore* param0, NativeSizedStruct* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	internal unsafe static void DeallocateDoubles(NativePairCore* param0, double* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	internal unsafe static void FillStrings(NativeSizedStruct* _First, uint _Count, NativeSizedStruct* _Pval, NativeValarrayCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		adj(_First, _Count, _Pval, _Al, 0, param4);
	}

	internal unsafe static NativeSizedStruct* MoveStrings(NativeSizedStruct* _First, NativeSizedStruct* _Last, NativeSizedStruct* _Dest)
	{
		_Nonscalar_ptr_iterator_tag param3 = default(_Nonscalar_ptr_iterator_tag);
		return MoveStrings(_First, _Last, _Dest, param3);
	}

	internal unsafe static NativeSizedStruct* MoveStringRange(dv* _this, NativeSizedStruct* _First, NativeSizedStruct* _Last, NativeSizedStruct* _Ptr)
	{
		return CopyStrings(_First, _Last, _Ptr, (NativeValarrayCore*)((nint)_this + 12));
	}

	/// <summary>
	/// Walks 28-byte records and calls DestroyStringScalar with action 0. That releases each
	/// string's contents but not the record; the caller frees the array as one block.
	/// </summary>
	internal unsafe static void DestroyStrings(NativeSizedStruct* _First, NativeSizedStruct* _Last, NativeValarrayCore* _Al)
	{
		NativeSizedStruct* ptr = _First;
		if (_First != _Last)
		{
			do
			{
				DestroyStringScalar(ptr, 0u);
				ptr = (NativeSizedStruct*)((nint)ptr + 28);
			}
			while (ptr != _Last);
		}
	}

	internal unsafe static double* MoveDoubleRange(dw* _this, double* _First, double* _Last, double* _Ptr)
	{
		return CopyDoubleRange(_First, _Last, _Ptr, (NativePairCore*)((nint)_this + 12));
	}

	internal unsafe static NativeStd.tr1.dy* MoveItemReferenceRange(dt* _this, NativeStd.tr1.dy* _First, NativeStd.tr1.dy* _Last, NativeStd.tr1.dy* _Ptr)
	{
		return CopyItemReferences(_First, _Last, _Ptr, (NativeStackCore*)((nint)_this + 12));
	}

	/// <summary>
	/// Releases the count of each 8-byte shared pointer in turn. An empty range does nothing.
	/// </summary>
	internal unsafe static void DestroyItemReferences(NativeStd.tr1.dy* _First, NativeStd.tr1.dy* _Last, NativeStackCore* _Al)
	{
		NativeStd.tr1.dy* ptr = _First;
		if (_First != _Last)
		{
			do
			{
				ReleaseItemReferenceCount((NativeStd.tr1.el*)ptr);
				ptr = (NativeStd.tr1.dy*)((nint)ptr + 8);
			}
			while (ptr != _Last);
		}
	}

	internal unsafe static _ItemPropertyReference* MovePropertyReferenceRange(dr* _this, _ItemPropertyReference* _First, _ItemPropertyReference* _Last, _ItemPropertyReference* _Ptr)
	{
		return CopyPropertyReferences(_First, _Last, _Ptr, (NativeDequeCore*)((nint)_this + 12));
	}

	internal unsafe static NativeStd.tr1.dz* MoveAuxParameterBlobRange(dq* _this, NativeStd.tr1.dz* _First, NativeStd.tr1.dz* _Last, NativeStd.tr1.dz* _Ptr)
	{
		return CopyAuxParameterBlobs(_First, _Last, _Ptr, (NativeStringCore*)((nint)_this + 12));
	}

	internal unsafe static void DestroyAuxParameterBlobs(NativeStd.tr1.dz* _First, NativeStd.tr1.dz* _Last, NativeStringCore* _Al)
	{
		NativeStd.tr1.dz* ptr = _First;
		if (_First != _Last)
		{
			do
			{
				ReleaseAuxParameterCount((NativeStd.tr1.em*)ptr);
				ptr = (NativeStd.tr1.dz*)((nint)ptr + 8);
			}
			while (ptr != _Last);
		}
	}

	internal unsafe static _AuxParameter* MoveAuxParameterRange(dp* _this, _AuxParameter* _First, _AuxParameter* _Last, _AuxParameter* _Ptr)
	{
		return CopyAuxParameters(_First, _Last, _Ptr, (NativeBitsetCore*)((nint)_this + 12));
	}

	/// <summary>
	/// A null destination counts as success and nothing is written; otherwise the double is copied.
	/// </summary>
	internal unsafe static void ConstructDouble(NativePairCore* _this, double* _Ptr, double* _Val)
	{
		double* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*_Ptr = *_Val;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Passes the address 12 bytes into the holder to yj as an ItemReferenceBlob, so the blob sits
	/// at offset 12 of the holder. The aux-parameter payload below uses the same offset with acy.
	/// </summary>
	internal unsafe static void DestroyItemReferencePayload(NativeStd.tr1.er* _this)
	{
		yj((ProjectWise.ItemReferenceBlob*)((nint)_this + 12));
	}

	internal unsafe static void DestroyAuxParameterPayload(NativeStd.tr1.es* _this)
	{
		acy((ProjectWise.AuxParameterBlob*)((nint)_this + 12));
	}

	internal unsafe static void DestroyStringVector(dv* _this)
	{
		TidyStringVector(_this);
	}

	internal unsafe static void DestroyDoubleVector(dw* _this)
	{
		TidyDoubleVector(_this);
	}

	/// <summary>
	/// Starts empty, then swaps with _Right, so this object takes both words and _Right ends with 0
	/// and 0. The reference count is not touched, because ownership only moves.
	/// </summary>
	internal unsafe static NativeStd.tr1.el* MoveConstructItemReferencePointer(NativeStd.tr1.el* _this, NativeStd.tr1.el* _Right)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		if (_this != _Right)
		{
			SwapItemReferencePointers(_this, _Right);
		}
		return _this;
	}

	/// <summary>
	/// Aux-parameter counterpart of MoveConstructItemReferencePointer, with the same zero-then-swap
	/// steps.
	/// </summary>
	internal unsafe static NativeStd.tr1.em* MoveConstructAuxParameterPointer(NativeStd.tr1.em* _this, NativeStd.tr1.em* _Right)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		if (_this != _Right)
		{
			SwapAuxParameterPointers(_this, _Right);
		}
		return _this;
	}

	/// <summary>
	/// The strings own heap contents, so they are destroyed before the array holding them is freed.
	/// </summary>
	internal unsafe static void TidyStringVector(dv* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			DestroyStrings((NativeSizedStruct*)*(int*)_this, (NativeSizedStruct*)*(int*)((nint)_this + 4), (NativeValarrayCore*)((nint)_this + 12));
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	internal unsafe static void TidyDoubleVector(dw* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	/// <summary>
	/// Exchanges both words, the count block first and then the blob pointer; no count changes.
	/// </summary>
	internal unsafe static void SwapItemReferencePointers(NativeStd.tr1.el* _this, NativeStd.tr1.el* _Right)
	{
		NativeStd.tr1._Ref_count_base* rep = (NativeStd.tr1._Ref_count_base*)*(int*)((nint)_this + 4);
		*(int*)((nint)_this + 4) = *(int*)((nint)_Right + 4);
		*(int*)((nint)_Right + 4) = (int)rep;
		ProjectWise.ItemReferenceBlob* ptr = (ProjectWise.ItemReferenceBlob*)*(int*)_this;
		*(int*)_this = *(int*)_Right;
		*(int*)_Right = (int)ptr;
	}

	internal unsafe static void SwapAuxParameterPointers(NativeStd.tr1.em* _this, NativeStd.tr1.em* _Right)
	{
		NativeStd.tr1._Ref_count_base* rep = (NativeStd.tr1._Ref_count_base*)*(int*)((nint)_this + 4);
		*(int*)((nint)_this + 4) = *(int*)((nint)_Right + 4);
		*(int*)((nint)_Right + 4) = (int)rep;
		ProjectWise.AuxParameterBlob* ptr = (ProjectWise.AuxParameterBlob*)*(int*)_this;
		*(int*)_this = *(int*)_Right;
		*(int*)_Right = (int)ptr;
	}

	internal unsafe static void ConstructIntValue(NativeQueueCore* _this, int* _Ptr, int* _Val)
	{
		int* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*_Ptr = *_Val;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void ConstructDoubleValue(NativePairCore* _this, double* _Ptr, double* _Val)
	{
		double* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*_Ptr = *_Val;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// As in the other construct helpers, a null slot is skipped. Otherwise the slot is
	/// copy-constructed through aem, and the source is left unchanged.
	/// </summary>
	internal unsafe static void ConstructItemReferencePointer(NativeStackCore* _this, NativeStd.tr1.dy* _Ptr, NativeStd.tr1.dy* _Val)
	{
		NativeStd.tr1.dy* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			CopyConstructItemReferencePointer(_Ptr, _Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void ConstructAuxParameterPointer(NativeStringCore* _this, NativeStd.tr1.dz* _Ptr, NativeStd.tr1.dz* _Val)
	{
		NativeStd.tr1.dz* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			CopyConstructAuxParameterPointer(_Ptr, _Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Move-assigns record by record in 28-byte steps and returns the destination end. Each source
	/// is left reset by MoveAssignString, not destroyed.
	/// </summary>
	internal unsafe static NativeSizedStruct* MoveStrings(NativeSizedStruct* _First, NativeSizedStruct* _Last, NativeSizedStruct* _Dest, _Nonscalar_ptr_iterator_tag param3)
	{
		if (_First != _Last)
		{
			do
			{
				MoveAssignString(_Dest, _First);
				_Dest = (NativeSizedStruct*)((nint)_Dest + 28);
				_First = (NativeSizedStruct*)((nint)_First + 28);
			}
			while (_First != _Last);
		}
		return _Dest;
	}

	internal unsafe static NativeSizedStruct* CopyStrings(NativeSizedStruct* _First, NativeSizedStruct* _Last, NativeSizedStruct* _Dest, NativeValarrayCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return aeg(_First, _Last, _Dest, _Al, 0, param4);
	}

	/// <summary>
	/// The byte count is the span rounded down to whole doubles, and the end is memmove's return
	/// value plus that count.
	/// </summary>
	internal unsafe static double* CopyDoubleRange(double* _First, double* _Last, double* _Dest, NativePairCore* _Al)
	{
		uint num = (uint)(int)(((nint)_Last - (nint)_First >> 3) * 8);
		return (double*)((nint)memmove(_Dest, _First, num) + (int)num);
	}

	internal unsafe static NativeStd.tr1.dy* CopyItemReferences(NativeStd.tr1.dy* _First, NativeStd.tr1.dy* _Last, NativeStd.tr1.dy* _Dest, NativeStackCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return aeh(_First, _Last, _Dest, _Al, 0, param4);
	}

	internal unsafe static _ItemPropertyReference* CopyPropertyReferences(_ItemPropertyReference* _First, _ItemPropertyReference* _Last, _ItemPropertyReference* _Dest, NativeDequeCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return aei(_First, _Last, _Dest, _Al, 0, param4);
	}

	internal unsafe static NativeStd.tr1.dz* CopyAuxParameterBlobs(NativeStd.tr1.dz* _First, NativeStd.tr1.dz* _Last, NativeStd.tr1.dz* _Dest, NativeStringCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return aej(_First, _Last, _Dest, _Al, 0, param4);
	}

	internal unsafe static _AuxParameter* CopyAuxParameters(_AuxParameter* _First, _AuxParameter* _Last, _AuxParameter* _Dest, NativeBitsetCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return aek(_First, _Last, _Dest, _Al, 0, param4);
	}

	internal unsafe static void PlaceInt(int* _Ptr, int* _Val)
	{
		int* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*_Ptr = *_Val;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void PlaceDouble(double* _Ptr, double* _Val)
	{
		double* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*_Ptr = *_Val;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void PlaceItemReferencePointer(NativeStd.tr1.dy* _Ptr, NativeStd.tr1.dy* _Val)
	{
		NativeStd.tr1.dy* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			CopyConstructItemReferencePointer(_Ptr, _Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void PlaceAuxParameterPointer(NativeStd.tr1.dz* _Ptr, NativeStd.tr1.dz* _Val)
	{
		NativeStd.tr1.dz* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			CopyConstructAuxParameterPointer(_Ptr, _Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Both words start at 0, and aem then receives the other pointer's blob and count block with
	/// false as its last argument. The source object is only read.
	/// </summary>
	[SpecialName]
	internal unsafe static NativeStd.tr1.dy* CopyConstructItemReferencePointer(NativeStd.tr1.dy* _this, NativeStd.tr1.dy* _Other)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		aem((NativeStd.tr1.el*)_this, (ProjectWise.ItemReferenceBlob*)*(int*)_Other, (NativeStd.tr1._Ref_count_base*)*(int*)((nint)_Other + 4), false);
		return _this;
	}

	/// <summary>
	/// The old count block goes to afg before it is overwritten, and the new pair is stored as
	/// given; nothing here increments its count.
	/// </summary>
	internal unsafe static void ResetItemReferencePointer(NativeStd.tr1.el* _this, ProjectWise.ItemReferenceBlob* _Other_ptr, NativeStd.tr1._Ref_count_base* _Other_rep)
	{
		uint num = (uint)*(int*)((nint)_this + 4);
		if (num != 0)
		{
			afg(num);
		}
		*(int*)((nint)_this + 4) = (int)_Other_rep;
		*(int*)_this = (int)_Other_ptr;
	}

	/// <summary>
	/// Aux-parameter counterpart of CopyConstructItemReferencePointer, passing false to aen.
	/// </summary>
	[SpecialName]
	internal unsafe static NativeStd.tr1.dz* CopyConstructAuxParameterPointer(NativeStd.tr1.dz* _this, NativeStd.tr1.dz* _Other)
	{
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		aen((NativeStd.tr1.em*)_this, (ProjectWise.AuxParameterBlob*)*(int*)_Other, (NativeStd.tr1._Ref_count_base*)*(int*)((nint)_Other + 4), false);
		return _this;
	}

	/// <summary>
	/// Same release-then-replace order as ResetItemReferencePointer.
	/// </summary>
	internal unsafe static void ResetAuxParameterPointer(NativeStd.tr1.em* _this, ProjectWise.AuxParameterBlob* _Other_ptr, NativeStd.tr1._Ref_count_base* _Other_rep)
	{
		uint num = (uint)*(int*)((nint)_this + 4);
		if (num != 0)
		{
			afg(num);
		}
		*(int*)((nint)_this + 4) = (int)_Other_rep;
		*(int*)_this = (int)_Other_ptr;
	}

	internal unsafe static void ConstructStringCopy(NativeValarrayCore* _Alval, NativeSizedStruct* _Pdest, NativeSizedStruct* _Src)
	{
		ConstructStringInPlace(_Alval, _Pdest, _Src);
	}

	/// <summary>
	/// Move-constructs into raw storage through MoveConstructString, with the same null and failure
	/// handling as the other construct helpers.
	/// </summary>
	internal unsafe static void ConstructStringInPlace(NativeValarrayCore* _this, NativeSizedStruct* _Ptr, NativeSizedStruct* _Val)
	{
		NativeSizedStruct* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			MoveConstructString(_Ptr, _Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// The forwarded call moves rather than copies: MoveItemReferenceInPlace swaps the source's
	/// words into the destination and leaves the source empty.
	/// </summary>
	internal unsafe static void ConstructItemReferenceCopy(NativeStackCore* _Alval, NativeStd.tr1.dy* _Pdest, NativeStd.tr1.dy* _Src)
	{
		MoveItemReferenceInPlace(_Alval, _Pdest, _Src);
	}

	internal unsafe static void ConstructPropertyReferenceCopy(NativeDequeCore* _Alval, _ItemPropertyReference* _Pdest, _ItemPropertyReference* _Src)
	{
		aev(_Alval, _Pdest, _Src);
	}

	/// <summary>
	/// Like ConstructItemReferenceCopy, this moves: the source aux pointer ends empty.
	/// </summary>
	internal unsafe static void ConstructAuxParameterBlobCopy(NativeStringCore* _Alval, NativeStd.tr1.dz* _Pdest, NativeStd.tr1.dz* _Src)
	{
		MoveAuxParameterInPlace(_Alval, _Pdest, _Src);
	}

	internal unsafe static void ConstructAuxParameterCopy(NativeBitsetCore* _Alval, _AuxParameter* _Pdest, _AuxParameter* _Src)
	{
		aex(_Alval, _Pdest, _Src);
	}

	/// <summary>
	/// Bit 0 of _Action also frees the record itself. DestroyStrings passes 0, so there only the
	/// contents go. The same pointer is returned either way.
	/// </summary>
	internal unsafe static void* DestroyStringScalar(NativeSizedStruct* _this, uint _Action)
	{
		sq(_this, true, 0u);
		if ((_Action & 1) != 0)
		{
			delete(_this);
		}
		return _this;
	}

	/// <summary>
	/// A null slot is skipped; otherwise the pointer pair moves from _Val into _Ptr through
	/// MoveConstructItemReferencePointer.
	/// </summary>
	internal unsafe static void MoveItemReferenceInPlace(NativeStackCore* _this, NativeStd.tr1.dy* _Ptr, NativeStd.tr1.dy* _Val)
	{
		NativeStd.tr1.dy* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			MoveConstructItemReferencePointer((NativeStd.tr1.el*)_Ptr, (NativeStd.tr1.el*)_Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void MoveAuxParameterInPlace(NativeStringCore* _this, NativeStd.tr1.dz* _Ptr, NativeStd.tr1.dz* _Val)
	{
		NativeStd.tr1.dz* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			MoveConstructAuxParameterPointer((NativeStd.tr1.em*)_Ptr, (NativeStd.tr1.em*)_Val);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Runs DestroyException on the object viewed as an exception; nothing is thrown here.
	/// </summary>
	internal unsafe static void ThrowBadWeakPtr(NativeStd.tr1.bad_weak_ptr* _this)
	{
		DestroyException((exception*)_this);
	}

	/// <summary>
	/// Always returns null, whatever type is asked for.
	/// </summary>
	internal unsafe static void* GetDeleter(NativeStd.tr1._Ref_count_base* _this, type_info* param1)
	{
		return null;
	}

	/// <summary>
	/// Record layout: text or heap pointer at 0, size in characters at +16, capacity at +20. Below
	/// capacity 8 the characters live in the first 16 bytes of the record and are copied with their
	/// terminator. From 8 up, the heap pointer is taken over and zeroed in the source, so only one
	/// record still holds it.
	/// </summary>
	internal unsafe static NativeSizedStruct* MoveAssignString(NativeSizedStruct* _this, NativeSizedStruct* _Right)
	{
		if (_this != _Right)
		{
			// The destination's current contents are released first; when both pointers name the
			// same record, all of this is skipped.
			sq(_this, true, 0u);
			if ((uint)*(int*)((nint)_Right + 20) < 8u)
			{
				// Copies size * 2 + 2 bytes, so size 3 copies 8 bytes: the 3 characters and the
				// zero after them.
				memmove(_this, _Right, (uint)(*(int*)((nint)_Right + 16) * 2 + 2));
			}
			else
			{
				*(int*)_this = *(int*)_Right;
				*(int*)_Right = 0;
			}
			*(int*)((nint)_this + 16) = *(int*)((nint)_Right + 16);
			*(int*)((nint)_this + 20) = *(int*)((nint)_Right + 20);
			// Ends with the same sq(false, 0) call that opens a new record, applied here to the
			// source.
			sq(_Right, false, 0u);
		}
		return _this;
	}

	/// <summary>
	/// Calls sq with false on the raw record before MoveAssignString, whose first step is sq with
	/// true on that same destination.
	/// </summary>
	internal unsafe static NativeSizedStruct* MoveConstructString(NativeSizedStruct* _this, NativeSizedStruct* _Right)
	{
		sq(_this, false, 0u);
		MoveAssignString(_this, _Right);
		return _this;
	}

	/// <summary>
	/// Turns the ushort.MaxValue end marker from ReadUInt16Value into 0 and passes every other
	/// value through.
	/// </summary>
	internal unsafe static ushort ReadMetaChar(ushort* _Meta)
	{
		ushort num = *_Meta;
		int result;
		if (num != ushort.MaxValue)
		{
			result = num;
		}
		else
		{
			result = 0;
		}
		return (ushort)result;
	}

	internal unsafe static void BoolStructNoOp(_Bool_struct* _this)
	{
	}

	/// <summary>
	/// Leaves the record in the state sq(false, 0) produces, the first step every string
	/// constructor here takes.
	/// </summary>
	internal unsafe static NativeSizedStruct* ConstructEmptyString(NativeSizedStruct* _this)
	{
		sq(_this, false, 0u);
		return _this;
	}

	/// <summary>
	/// Bind-column entries get no per-element cleanup, so tidying frees only the block and zeroes
	/// the three words.
	/// </summary>
	internal unsafe static void DestroyBindColumnVector(fa* _this)
	{
		TidyBindColumnVector(_this);
	}

	/// <summary>
	/// Aliasing-aware append for 8-byte _AASQLBINDCOL_stc entries, grown with afr and written with
	/// afy or aga.
	/// </summary>
	internal unsafe static void PushBindColumn(fa* _this, _AASQLBINDCOL_stc* _Val)
	{
		if (IsInsideBindColumnVector(_this, _Val))
		{
			uint num = (uint)(int)((nint)_Val - *(int*)_this >> 3);
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				afr(_this, 1u);
			}
			afy((NativeFunctionCore*)((nint)_this + 12), (_AASQLBINDCOL_stc*)*(int*)((nint)_this + 4), (_AASQLBINDCOL_stc*)((int)(num * 8u) + *(int*)_this));
			*(int*)((nint)_this + 4) += 8;
		}
		else
		{
			if (*(int*)((nint)_this + 4) == *(int*)((nint)_this + 8))
			{
				afr(_this, 1u);
			}
			aga((_AASQLBINDCOL_stc*)*(int*)((nint)_this + 4), _Val);
			*(int*)((nint)_this + 4) += 8;
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsInsideBindColumnVector(fa* _this, _AASQLBINDCOL_stc* _Ptr)
	{
		int result;
		if (!((nuint)_Ptr >= (uint)*(int*)((nint)_this + 4)) && !((uint)*(int*)_this > (nuint)_Ptr))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	internal unsafe static void TidyBindColumnVector(fa* _this)
	{
		if (*(int*)_this != 0)
		{
			TidyContainer((_Container_base0*)_this);
			delete((void*)*(int*)_this);
		}
		*(int*)_this = 0;
		*(int*)((nint)_this + 4) = 0;
		*(int*)((nint)_this + 8) = 0;
	}

	/// <summary>
	/// Growth for 8-byte entries, with ceiling uint.MaxValue / 8.
	/// </summary>
	internal unsafe static uint GrowBindColumnCapacity(fa* _this, uint _Count)
	{
		uint num = (uint)(*(int*)((nint)_this + 8) - *(int*)_this >> 3);
		uint num2 = num >> 1;
		uint num3;
		if (536870911u - num2 < num)
		{
			num3 = 0u;
		}
		else
		{
			num3 = num2 + num;
		}
		uint result = num3;
		if (num3 < _Count)
		{
			result = _Count;
		}
		return result;
	}

	internal unsafe static void DeallocateBindColumns(NativeFunctionCore* param0, _AASQLBINDCOL_stc* _Ptr, uint param2)
	{
		delete(_Ptr);
	}

	internal unsafe static _AASQLBINDCOL_stc* MoveBindColumnRange(fa* _this, _AASQLBINDCOL_stc* _First, _AASQLBINDCOL_stc* _Last, _AASQLBINDCOL_stc* _Ptr)
	{
		return CopyBindColumns(_First, _Last, _Ptr, (NativeFunctionCore*)((nint)_this + 12));
	}

	internal unsafe static _AASQLBINDCOL_stc* CopyBindColumns(_AASQLBINDCOL_stc* _First, _AASQLBINDCOL_stc* _Last, _AASQLBINDCOL_stc* _Dest, NativeFunctionCore* _Al)
	{
		_Nonscalar_ptr_iterator_tag param4 = default(_Nonscalar_ptr_iterator_tag);
		return agb(_First, _Last, _Dest, _Al, 0, param4);
	}

	internal unsafe static void ConstructBindColumn(NativeFunctionCore* _Alval, _AASQLBINDCOL_stc* _Pdest, _AASQLBINDCOL_stc* _Src)
	{
		agd(_Alval, _Pdest, _Src);
	}

	internal unsafe static void DestroyBindColumnHolder(fd* _this)
	{
		agf(_this);
	}

	/// <summary>
	/// Decides from __native_dllmain_reason and __native_vcclrit_reason, where uint.MaxValue means
	/// unset. An unset dllmain reason gives true; otherwise a set vcclrit reason gives true;
	/// otherwise the result is true unless the dllmain reason is 0 or 1. So dllmain 1 with vcclrit
	/// unset gives false, and dllmain 2 gives true.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeReasonKnown()
	{
		int result;
		if (__native_dllmain_reason == uint.MaxValue)
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		if ((byte)result == 0)
		{
			return true;
		}
		int result2;
		if (__native_vcclrit_reason == uint.MaxValue)
		{
			result2 = 0;
		}
		else
		{
			result2 = 1;
		}
		if ((byte)result2 != 0)
		{
			return true;
		}
		int result3;
		if ((byte)((__native_dllmain_reason == 1u) ? 1 : 0) == 0 && (byte)((__native_dllmain_reason == 0u) ? 1 : 0) == 0)
		{
			result3 = 1;
		}
		else
		{
			result3 = 0;
		}
		return (byte)result3 != 0;
	}

	/// <summary>
	/// Wraps both exceptions so the primary failure stays the inner exception and the later one
	/// travels with it as the nested exception.
	/// </summary>
	internal static void ThrowNestedLoadFailure(Exception innerException, Exception nestedException)
	{
		throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
	}

	/// <summary>
	/// Both throwers raise ModuleLoadException with the given message; the overload below also
	/// keeps the cause as the inner exception.
	/// </summary>
	internal static void ThrowModuleLoadFailure(string errorMessage)
	{
		throw new ModuleLoadException(errorMessage);
	}

	internal static void ThrowModuleLoadFailureWithInner(string errorMessage, Exception innerException)
	{
		throw new ModuleLoadException(errorMessage, innerException);
	}

	/// <summary>
	/// Adds the handler to the shared ModuleUninitializer instance; RegisterUnloadEvents uses it to
	/// hook up OnDomainUnload.
	/// </summary>
	internal static void RegisterUninitializer(EventHandler handler)
	{
		ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
	}

	/// <summary>
	/// Builds the managed Guid field by field: a 32-bit value at 0, two 16-bit values at 4 and 6,
	/// then bytes 8 to 15 in order. Each multi-byte field is read in the machine's byte order.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static Guid ToSystemGuid(_GUID* guid)
	{
		Guid result = new Guid((uint)*(int*)guid, *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
		return result;
	}

	/// <summary>
	/// Never reads cookie and always returns 0; its only effect is the GC.KeepAlive call on a boxed
	/// constant.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static int KeepCookieAlive(void* cookie)
	{
		GC.KeepAlive(int.MaxValue);
		return 0;
	}

	/// <summary>
	/// True in two cases: ago() holds while qi is false, or agp() holds while qk is false and the
	/// native startup state is still __uninitialized.
	/// </summary>
	[SecuritySafeCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeShutdownPending()
	{
		int result;
		if ((ago() && !qi) || (agp() && !qk && __native_startup_state == __enative_startup_state.__uninitialized))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	/// <summary>
	/// Reports the qj field as it is.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeStartupComplete()
	{
		return qj;
	}

	/// <summary>
	/// Each Reset method below sets one static back to its starting value: zero, false or
	/// NotStarted.
	/// </summary>
	internal static void ResetExitCallbackCount()
	{
		ExitCallbackCount = 0;
	}

	internal static void ResetUninitializeFlag()
	{
		UninitializeFlag = 0;
	}

	internal static void ResetUnloadHandled()
	{
		UnloadHandled = false;
	}

	internal static void ResetDomainProgress()
	{
		DomainProgress = Progress.State.NotStarted;
	}

	internal static void ResetThreadProgress()
	{
		ThreadProgress = Progress.State.NotStarted;
	}

	internal static void ResetModuleProgress()
	{
		ModuleProgress = Progress.State.NotStarted;
	}

	internal static void ResetStartupProgress()
	{
		StartupProgress = Progress.State.NotStarted;
	}

	/// <summary>
	/// Records the failure message before calling ags, so if ags throws, a caller that reads the
	/// message from the same handle learns that this step failed.
	/// </summary>
	[SecurityCritical]
	internal unsafe static void InitializeAppDomainOrFail(LanguageSupport* pThis)
	{
		SetErrorHandleMessage((fe*)pThis, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		ags();
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void RegisterUnloadEvents(LanguageSupport* pThis)
	{
		// Same record-then-act order: the message names the unload-event registration before
		// OnDomainUnload is added.
		SetErrorHandleMessage((fe*)pThis, "The C++ module failed to load during registration for the unload events.\n");
		RegisterUninitializer(new EventHandler(OnDomainUnload));
	}

	/// <summary>
	/// Runs _app_exit_callback. OnDomainUnload and HandleUnloadFailure call it after deciding
	/// whether ahj will follow.
	/// </summary>
	[SecurityCritical]
	internal static void RunAppExitCallback()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs _exit_callback and clears qi. The C runtime cleanup and the reset of the native startup
	/// state happen only if qo was set, and qo is cleared with them. qk is cleared last and 0 is
	/// returned in every case; cookie is not read.
	/// </summary>
	[SecurityCritical]
	internal unsafe static int ExitNativeModule(void* cookie)
	{
		_exit_callback();
		qi = false;
		if (qo)
		{
			_cexit();
			__native_startup_state = __enative_startup_state.__uninitialized;
			qo = false;
		}
		qk = false;
		return 0;
	}

	/// <summary>
	/// Runs the exit path at most once per latch: ExitCallbackCount must be non-zero, and this call
	/// must be the one that flips UninitializeFlag from 0 to 1.
	/// </summary>
	[PrePrepareMethod]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	internal static void OnDomainUnload(object source, EventArgs arguments)
	{
		if (ExitCallbackCount != 0 && Interlocked.Exchange(ref UninitializeFlag, 1) == 0)
		{
			// Whether ahj follows is decided by the decrement, before the callbacks run: ql at 2
			// becomes 1 and ahj is skipped, while ql at 1 becomes 0 and ahj runs.
			bool flag = Interlocked.Decrement(ref ql) == 0;
			RunAppExitCallback();
			if (flag)
			{
				ahj();
			}
		}
	}

	/// <summary>
	/// Undoes the ql increment from InitializeNativeModule through the same decrement, exit
	/// callbacks and possible ahj as OnDomainUnload, without the latch checks. Anything thrown here
	/// is wrapped together with the original failure, and a throw that is not an Exception is
	/// passed on with a null nested exception.
	/// </summary>
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void HandleUnloadFailure(LanguageSupport* pThis, Exception innerException)
	{
		try
		{
			bool flag = Interlocked.Decrement(ref ql) == 0;
			RunAppExitCallback();
			if (flag)
			{
				ahj();
			}
		}
		catch (Exception nestedException)
		{
			ThrowNestedLoadFailure(innerException, nestedException);
		}
		catch
		{
			ThrowNestedLoadFailure(innerException, null);
		}
	}

	/// <summary>
	/// The language-support object is a single GCHandle word that later holds the current failure
	/// message.
	/// </summary>
	[SecurityCritical]
	internal unsafe static LanguageSupport* ConstructLanguageSupport(LanguageSupport* _this)
	{
		AllocateErrorHandle((fe*)_this);
		return _this;
	}

	/// <summary>
	/// Frees the handle made by ConstructLanguageSupport and zeroes its word.
	/// </summary>
	[SecurityCritical]
	internal unsafe static void DestroyLanguageSupport(LanguageSupport* _this)
	{
		FreeErrorHandle((fe*)_this);
	}

	/// <summary>
	/// Records the generic failure message, increments ql, then calls ahg. Any failure rolls back
	/// the increment and is rethrown as ModuleLoadException with the last message recorded.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal unsafe static void InitializeNativeModule(LanguageSupport* pThis)
	{
		bool flag = false;
		// Marks the following try as a constrained region, so the finally below runs to completion
		// even if a thread abort arrives.
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			SetErrorHandleMessage((fe*)pThis, "The C++ module failed to load.\n");
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				// The increment and the flag sit together in a finally block so they cannot be
				// separated; the flag tells the catch blocks whether HandleUnloadFailure has an
				// increment to undo.
				Interlocked.Increment(ref ql);
				flag = true;
			}
			ahg(pThis);
		}
		catch (Exception ex)
		{
			if (flag)
			{
				HandleUnloadFailure(pThis, ex);
			}
			// HandleUnloadFailure may throw a nested-failure exception first. Otherwise the load
			// failure is rethrown with the message of the step that failed.
			ThrowModuleLoadFailureWithInner(GetErrorHandleMessage((fe*)pThis), ex);
		}
		catch
		{
			if (flag)
			{
				HandleUnloadFailure(pThis, null);
			}
			ThrowModuleLoadFailureWithInner(GetErrorHandleMessage((fe*)pThis), null);
		}
	}

	/// <summary>
	/// Allocates a normal GCHandle with no target and keeps its value in the first word.
	/// SetErrorHandleMessage later points it at a string, and FreeErrorHandle releases and zeroes
	/// it.
	/// </summary>
	[SecuritySafeCritical]
	[DebuggerStepThrough]
	internal unsafe static fe* AllocateErrorHandle(fe* _this)
	{
		IntPtr s = (IntPtr)GCHandle.Alloc(null);
		*(int*)_this = (int)s.ToPointer();
		return _this;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void FreeErrorHandle(fe* _this)
	{
		IntPtr ptr = new IntPtr(*(int*)_this);
		((GCHandle)ptr).Free();
		*(int*)_this = 0;
	}

	/// <summary>
	/// Replaces the handle's Target in place, so the handle value stored in the object stays the
	/// same from one step to the next.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static fe* SetErrorHandleMessage(fe* _this, string message)
	{
		IntPtr ptr = new IntPtr(*(int*)_this);
		GCHandle gCHandle = (GCHandle)ptr;
		gCHandle.Target = message;
		return _this;
	}

	/// <summary>
	/// Casts the current Target to string; until a message is set, that Target is null.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static string GetErrorHandleMessage(fe* _this)
	{
		IntPtr ptr = new IntPtr(*(int*)_this);
		GCHandle gCHandle = (GCHandle)ptr;
		return (string)gCHandle.Target;
	}

	/// <summary>
	/// Returns the GCHandle rebuilt from ValueHandle, boxed as a ValueType, or null while
	/// ValueHandle is null.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static ValueType GetValueHandleTarget()
	{
		if (ValueHandle != null)
		{
			IntPtr ptr = new IntPtr(ValueHandle);
			return (ValueType)GCHandle.FromIntPtr(ptr);
		}
		return null;
	}

	/// <summary>
	/// ValueHandle is cleared before ahw receives the new object.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void SetValueHandleTarget(object value)
	{
		ValueHandle = null;
		ahw(value);
	}

	/// <summary>
	/// True when ahx returns an object. The monitor helpers and lock scopes test this before doing
	/// anything else.
	/// </summary>
	[SecuritySafeCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasLockObject()
	{
		int result;
		if (ahx() == null)
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return (byte)result != 0;
	}

	/// <summary>
	/// The first entry creates a new object through SetValueHandleTarget and restarts the depth at
	/// 0, and every entry then adds 1. Two entries from a cold start leave LockDepth at 2.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EnterLockScope()
	{
		if (!HasLockObject())
		{
			SetValueHandleTarget(new object());
			LockDepth = 0;
		}
		LockDepth++;
	}

	/// <summary>
	/// Each exit removes one level, and ahy runs on reaching 0, so exits must match earlier entries
	/// one for one.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void ExitLockScope()
	{
		LockDepth--;
		if (LockDepth == 0)
		{
			ahy();
		}
	}

	/// <summary>
	/// Locks on the object returned by ahx; callers use the Try variants when that object may be
	/// missing.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static void EnterMonitor()
	{
		Monitor.Enter(ahx());
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void ExitMonitor()
	{
		Monitor.Exit(ahx());
	}

	/// <summary>
	/// Enters the monitor only when a lock object exists and reports whether it did. _atexit_helper
	/// leaves the exit list untouched when this returns false.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryEnterMonitor()
	{
		bool result = false;
		if (HasLockObject())
		{
			EnterMonitor();
			result = true;
		}
		return result;
	}

	/// <summary>
	/// Mirror of TryEnterMonitor: the monitor is exited only when a lock object exists, and the
	/// result says whether it was.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryExitMonitor()
	{
		bool result = false;
		if (HasLockObject())
		{
			ExitMonitor();
			result = true;
		}
		return result;
	}

	/// <summary>
	/// Opens one more scope, then reports whether a lock object exists; the exit-list initialisers
	/// test this result before allocating.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool EnterLockScopeChecked()
	{
		EnterLockScope();
		return HasLockObject();
	}

	/// <summary>
	/// Closes one scope opened by EnterLockScopeChecked or EnterLockScope.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void LeaveLockScope()
	{
		ExitLockScope();
	}

	/// <summary>
	/// Appends func to an encoded exit-function list of 4-byte slots and grows the list when it is
	/// full. Returns 0 on success, or -1 for a null func, a missing lock object or a memory
	/// failure.
	/// </summary>
	[SecurityCritical]
	internal unsafe static int _atexit_helper(delegate*<void> func, uint* __pexit_list_size, delegate*<void>** __ponexitend_e, delegate*<void>** __ponexitbegin_e)
	{
		bool controlV = true;
		delegate*<void> registered = null;
		if (func == null)
		{
			return -1;
		}
		if (TryEnterMonitor() == controlV)
		{
			try
			{
				try
				{
					delegate*<void>* begin = (delegate*<void>*)DecodePointer(*__ponexitbegin_e);
					delegate*<void>* end = (delegate*<void>*)DecodePointer(*__ponexitend_e);
					// Byte distance between the decoded end and begin; shifted right by 2, it is
					// the number of functions registered.
					int used = (int)((nint)end - (nint)begin);
					// Growth starts once the used slot count reaches capacity: with capacity 32
					// and 32 slots used, 31 < 32 holds.
					if (*__pexit_list_size - 1u < (uint)used >> 2)
					{
						try
						{
							// Adds the current size in bytes, capped at 2048 bytes, and the
							// matching slot count, capped at 512. Capacity 32 (128 bytes) becomes
							// 64 in 256 bytes; capacity 1000 (4000 bytes) becomes 1512 in 6048
							// bytes.
							uint byteCount = *__pexit_list_size * 4u;
							uint increase = byteCount < 2048u ? byteCount : 2048u;
							IntPtr grown = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(byteCount + increase)));
							// ReAllocHGlobal may move the block, so end is rebuilt from the new
							// base plus the saved byte offset before begin is replaced.
							end = (delegate*<void>*)((nint)grown.ToPointer() + used);
							begin = (delegate*<void>*)grown.ToPointer();
							uint size = *__pexit_list_size;
							uint extra = 512u < size ? 512u : size;
							*__pexit_list_size = size + extra;
						}
						catch (OutOfMemoryException)
						{
							// Fallback when the larger request fails: only 4 more slots (16
							// bytes). If this also fails, the outer catch swallows the exception,
							// registered stays null and the call returns -1.
							IntPtr grown = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(*__pexit_list_size * 4u) + 16));
							end = (delegate*<void>*)((nint)grown.ToPointer() - (nint)begin + (nint)end);
							begin = (delegate*<void>*)grown.ToPointer();
							*__pexit_list_size += 4u;
						}
					}
					*end = func;
					// end moves past the slot just written, and only then are both bounds
					// re-encoded, so the list fields change only after a successful write.
					end++;
					registered = func;
					*__ponexitbegin_e = (delegate*<void>*)EncodePointer(begin);
					*__ponexitend_e = (delegate*<void>*)EncodePointer(end);
				}
				catch (OutOfMemoryException)
				{
				}
			}
			finally
			{
				// Runs in finally so the monitor is released whether or not an out-of-memory
				// exception occurred.
				TryExitMonitor();
			}
			// registered is set only after the slot is written, which separates success from a
			// swallowed allocation failure.
			if (registered != null)
			{
				return 0;
			}
		}
		return -1;
	}

	/// <summary>
	/// Creates the module exit list: 128 bytes holding 32 slots of 4 bytes, with encoded begin and
	/// end equal and capacity qs set to 32. Returns 1 only when a lock object exists after the
	/// scope is entered; otherwise nothing is allocated and 0 is returned.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static int _initatexit_m()
	{
		bool controlV = true;
		int result = 0;
		// Each call enters one more lock scope and so raises LockDepth.
		if (EnterLockScopeChecked() == controlV)
		{
			IntPtr val = Marshal.AllocHGlobal(128);
			qt = (delegate*<void>*)EncodePointer(val.ToPointer());
			qu = qt;
			qs = 32u;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// App-domain counterpart that fills the static list fields above. Unlike _initatexit_m, it
	/// returns 1 even when no lock object exists and nothing was allocated.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static int _initatexit_app_domain()
	{
		bool controlV = true;
		if (EnterLockScopeChecked() == controlV)
		{
			IntPtr val = Marshal.AllocHGlobal(128);
			__onexitbegin_app_domain = (delegate*<void>*)EncodePointer(val.ToPointer());
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32u;
		}
		return 1;
	}

	/// <summary>
	/// Finds the module that defines ThisModule; ResolveMethodPointer looks up its metadata tokens
	/// there.
	/// </summary>
	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// Treats the value in methodToken as a metadata token, not as code. Its low 32 bits are
	/// resolved to a method of this module, and the runtime's native entry address for that method
	/// is returned.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static delegate*<void*> ResolveMethodPointer(delegate*<void*> methodToken)
	{
		ModuleHandle module = GetThisModuleHandle();
		RuntimeMethodHandle method = module.ResolveMethodHandle((int)(void*)methodToken);
		IntPtr pointer = method.GetFunctionPointer();
		return (delegate*<void*>)pointer.ToPointer();
	}
}
