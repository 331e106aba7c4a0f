/*
 * Connects managed code to native record tables and to the aaApi and odsUtil functions declared
 * here, and runs the module's load, unload and exit-callback machinery. Native vectors are read as
 * three 32-bit words: begin, end and capacity end. The To... methods walk from begin to end at a
 * fixed record stride and copy integers and strings into managed items. The Tidy, Clear and Pop
 * methods run a per-record helper and then free or trim the storage, and AllocateElements and
 * DeallocateElements must see the same count and size. Exit lists, a reference-counted monitor
 * lock and a GC-handle error message are shared statics, and _atexit_helper adds nothing until a
 * lock object exists.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using b;

internal partial class Module1
{
	/// <summary>
	/// FixedAddressValueType keeps each of these statics at one address for its whole lifetime. The
	/// Progress fields record how far each start-up stage has got, and the Reset methods further
	/// down put them back to NotStarted.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress InitializedVtables;

	/// <summary>
	/// OnDomainUnload's Interlocked.Exchange sets this to 1 on the first call that gets past it.
	/// Later calls then find 1 and return without running the exit callbacks a second time.
	/// </summary>
	[FixedAddressValueType]
	internal static int Uninitialized;

	[FixedAddressValueType]
	internal static Progress InitializedNative;

	/// <summary>
	/// While this is 0, OnDomainUnload does nothing at all. ResetInitialized is the only method
	/// here that writes it.
	/// </summary>
	[FixedAddressValueType]
	internal static int Initialized;

	[FixedAddressValueType]
	internal static Progress InitializedPerAppDomain;

	[FixedAddressValueType]
	internal static bool IsDefaultDomain;

	[FixedAddressValueType]
	internal static Progress InitializedPerProcess;

	/// <summary>
	/// Holds the end of the app-domain exit list in EncodePointer form, so DecodePointer has to be
	/// applied before it is used as an address. It starts equal to __onexitbegin_app_domain, which
	/// means the list is empty.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Holds the raw value of a GCHandle. GetLockHandle turns it back into a GCHandle and returns
	/// null while it is null, and SetLockObject clears it before handing the new object to dus.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static void* LockHandle;

	/// <summary>
	/// Counts AddLockRef calls that ReleaseLockRef has not yet matched. AddLockRef resets it to 0
	/// whenever it creates a new lock object, and ReleaseLockRef calls duu when the count falls to
	/// 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int LockRefCount;

	/// <summary>
	/// Holds the capacity of the app-domain exit list in 4-byte entries, not in bytes.
	/// _initatexit_app_domain sets it to 32 for its 128-byte block, and _atexit_helper raises it
	/// when the block grows.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;

	/// <summary>
	/// Holds the start of the app-domain exit list in EncodePointer form. It can move when
	/// _atexit_helper reallocates the block to grow the list.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitbegin_app_domain;

	/// <summary>
	/// DecodePointer and EncodePointer are the kernel32 pair that the exit-list code uses. Each
	/// list pointer is stored encoded and is decoded again before the list is read or extended.
	/// </summary>
	[DllImport("KERNEL32.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "DecodePointer", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	public static extern unsafe void* DecodePointer(void* _Ptr);

	[DllImport("KERNEL32.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "EncodePointer", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	public static extern unsafe void* EncodePointer(void* _Ptr);

	/// <summary>
	/// AllocateElements and DeallocateElements call this whenever one of their size, pointer or
	/// header checks fails.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "?_invalid_parameter_noinfo_noreturn@@YAXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void _invalid_parameter_noinfo_noreturn();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "?_CxxQueryExceptionSize@@YAHXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int __CxxQueryExceptionSize();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "_CxxThrowException", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__CxxDetectRethrow", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int __CxxDetectRethrow(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__CxxUnregisterExceptionObject", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void __CxxUnregisterExceptionObject(void* p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__CxxExceptionFilter", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void delete(void* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void delete(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__std_exception_copy", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void __std_exception_copy(__std_exception_data* p0, __std_exception_data* p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "??1?$_Tidy_deallocate_guard@$$CBD@std@@QAE@XZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void DestroyDeallocateGuard(sbyte* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "??1_Pad@std@@QAE@XZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void DestroyPad(sbyte* p0);

	/// <summary>
	/// AllocateElements calls this when _Count times _Sz would not fit in 32 bits, or when adding
	/// the alignment slack would wrap.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "??1bad_alloc@std@@UAE@XZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void ThrowBadAlloc();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* @new(uint p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__CxxRegisterExceptionObject", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int __CxxRegisterExceptionObject(void* p0, void* p1);

	/// <summary>
	/// memmove copies correctly even when the source and destination ranges overlap. MoveStringFrom
	/// and the Copy...Range methods below rely on it.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "memmove", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* memmove(void* p0, void* p1, uint p2);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void FreeNative(void* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__std_exception_destroy", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void __std_exception_destroy(__std_exception_data* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelectGetValuePtr", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SqlSelectGetValuePtr(int p0, int p1, int* p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelectGetData", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static char* aaApi_SqlSelectGetData(int p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "_wtol", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int _wtol(char* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelectGetNumericProperty", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_SqlSelectGetNumericProperty(int p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaOApi_UtilityRollBack", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaOApi_UtilityRollBack();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_RemoveErrorStackBookmark", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_RemoveErrorStackBookmark(int p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_AddErrorStackBookmark", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_AddErrorStackBookmark();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaOApi_UtilityCommit", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaOApi_UtilityCommit();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaOApi_UtilityStartTransaction", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaOApi_UtilityStartTransaction();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetActiveDatasource", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_GetActiveDatasource();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_ActivateDatasourceByHandle", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_ActivateDatasourceByHandle(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_Free", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_Free(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_FindItemsToBuffer", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_FindItemsToBuffer(_SearchContext* p0, void* p1, int* p2, _FINDDOC_RESULTS** p3);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "_itow", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static char* _itow(int p0, char* p1, int p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SQueryCriDataBufferAddUnrestrictedLengthCriterion", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SQueryCriDataBufferAddUnrestrictedLengthCriterion(void* p0, int p1, int p2, _GUID* p3, char* p4, int p5, int p6, int p7, char* p8);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GUIDSelectProjectDataBuffer", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_GUIDSelectProjectDataBuffer(_GUID* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GUIDSelectDocumentDataBuffer", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_GUIDSelectDocumentDataBuffer(_GUID* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GUIDGetAccessMaskForUser", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static uint aaApi_GUIDGetAccessMaskForUser(_AADMSACC_OBJECT* p0, int p1, int p2, int p3);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetCurrentUserId", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_GetCurrentUserId();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_DmsDataBufferGetCount", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_DmsDataBufferGetCount(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SelectUserListMemberDataBufferByProp", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SelectUserListMemberDataBufferByProp(int p0, int p1, int p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SelectGroupMemberDataBufferById", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SelectGroupMemberDataBufferById(int p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_DmsDataBufferGetGuidProperty", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static _GUID* aaApi_DmsDataBufferGetGuidProperty(void* p0, int p1, int p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_DmsDataBufferGetNumericProperty", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_DmsDataBufferGetNumericProperty(void* p0, int p1, int p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetLastErrorId", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_GetLastErrorId();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SelectParentRichProject", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SelectParentRichProject(int p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetProjectIdsByGUIDs", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_GetProjectIdsByGUIDs(int p0, _GUID* p1, int* p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SelectRichProjectOfFolder", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SelectRichProjectOfFolder(int p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetDocumentIdsByGUIDs", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_GetDocumentIdsByGUIDs(int p0, _GUID* p1, _AADOC_ITEM* p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_DmsDataBufferFree", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void aaApi_DmsDataBufferFree(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetVersionRecord", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_GetVersionRecord(int p0, int* p1, int* p2, int* p3, int* p4, char** p5, char** p6);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_CompareVersionRecord", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_CompareVersionRecord(int p0, int p1, int p2, int p3, int p4);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SetVersionRecord", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_SetVersionRecord(int p0, int p1, int p2, int p3, int p4, char* p5);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ODSUtilityDLL.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "odsUtil_addSequence", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int odsUtil_addSequence(ulong* p0, char* p1, uint p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SetLastError", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_SetLastError(int p0, char* p1, char* p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetLastErrorDetail", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static char* aaApi_GetLastErrorDetail();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetLastErrorMessage", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static char* aaApi_GetLastErrorMessage();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetWinDotNetUICultureCodeAlloc", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static char* aaApi_GetWinDotNetUICultureCodeAlloc();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_ExecuteSqlStatement", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_ExecuteSqlStatement(char* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ODSUtilityDLL.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "request_sendClientRequest", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int request_sendClientRequest(ulong* p0, uint p1, uint p2, uint p3, void* p4, uint p5, void** p6, uint* p7);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ODSUtilityDLL.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetCurrentSession2", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_GetCurrentSession2(ulong* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelectDataBufGetValue", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static char* aaApi_SqlSelectDataBufGetValue(void* p0, int p1, int p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelectDataBufGetNumericValue", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_SqlSelectDataBufGetNumericValue(void* p0, int p1, int p2, int* p3);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetSqlCurrentTimeString2", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_GetSqlCurrentTimeString2(char* p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetActiveDatasourceType", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_GetActiveDatasourceType();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ODSUtilityDLL.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "odsUtil_dsqlReleaseConnection", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int odsUtil_dsqlReleaseConnection(ulong* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ODSUtilityDLL.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "odsUtil_getNextSequenceNumber", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int odsUtil_getNextSequenceNumber(ulong* p0, int* p1, char* p2, int p3);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ODSUtilityDLL.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "odsUtil_dsqlGetConnection", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int odsUtil_dsqlGetConnection(ulong* p0);

	/// <summary>
	/// SqlSelectWithRetry and SqlSelectDataBufferWithRetry further down wrap this call and the next
	/// one. Each wrapper retries at most once.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelect", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_SqlSelect(char* p0, _AABINDREQ_stc* p1, int* p2);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_SqlSelectDataBuffer", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* aaApi_SqlSelectDataBuffer(char* p0, _AABINDREQ_stc* p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetNumericSetting", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static int aaApi_GetNumericSetting(int p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_GetSqlDataTypeFormattedString2", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_GetSqlDataTypeFormattedString2(int p0, int p1, int p2, uint p3, char* p4, uint p5);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("WaApi.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "aaApi_FormatValueToSQLString", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int aaApi_FormatValueToSQLString(int p0, void* p1, int p2, int p3, char* p4, uint p5);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* AllocNative(uint p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void FreeNative(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static void* _getFiberPtrId();

	/// <summary>
	/// UninitializeDefaultDomain calls this only while bkm is set.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "_cexit", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void _cexit();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("KERNEL32.dll", PreserveSig = true, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Auto, EntryPoint = "Sleep", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void Sleep(uint p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "abort", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void abort();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void __security_init_cookie();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("ucrtbase.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "__FrameUnwindFilter", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe extern static int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("msvcr120.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Auto, EntryPoint = "terminate", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal extern static void terminate();

	internal unsafe static void* AllocateElements(uint _Count, uint _Sz, [MarshalAs(UnmanagedType.U1)] bool _Try_aligned_allocation)
	{
		if (_Count == 0u)
		{
			return null;
		}
		// Checks the multiplication before doing it. With _Sz = 8, uint.MaxValue / 8 is 536870911,
		// so any larger _Count, whose product would wrap, is rejected here.
		if (uint.MaxValue / _Sz < _Count)
		{
			ThrowBadAlloc();
		}
		uint size = _Count * _Sz;
		void* result;
		// Only large requests take the aligned path. A 4095-byte request, or any request with the
		// flag clear, goes straight to @new in the else branch.
		if (_Try_aligned_allocation && 4096u <= size)
		{
			// Adds 31 bytes of alignment room plus 4 bytes for the stored raw pointer. The test
			// that follows catches wrap-around when size is within 35 of uint.MaxValue.
			uint num = size + 35u;
			if (num <= size)
			{
				ThrowBadAlloc();
			}
			uint raw = (uint)@new(num);
			if (raw == 0u)
			{
				_invalid_parameter_noinfo_noreturn();
			}
			// Rounds raw + 35 down to a multiple of 32 and stores raw in the 4 bytes just below
			// the result. Example: raw 0x00501008 becomes 0x0050102B, masked to 0x00501020, with
			// raw written at 0x0050101C. The gap between raw and the result is always between 4
			// and 35 bytes.
			result = (void*)(raw + 35u & 4294967264u);
			*(int*)((nint)result - 4) = (int)raw;
		}
		else
		{
			// Requests below 4096 bytes, or with the flag clear, use @new directly with no header.
			// A null result goes to _invalid_parameter_noinfo_noreturn instead of being returned.
			result = @new(size);
			if (result == null)
			{
				_invalid_parameter_noinfo_noreturn();
			}
		}
		return result;
	}

	/// <summary>
	/// Frees a block that AllocateElements returned. _Count and _Sz must match the allocation,
	/// because the 4096-byte threshold decides whether an aligned header is expected in front of
	/// _Ptr.
	/// </summary>
	internal unsafe static void DeallocateElements(void* _Ptr, uint _Count, uint _Sz)
	{
		if (_Count > uint.MaxValue / _Sz)
		{
			_invalid_parameter_noinfo_noreturn();
		}
		// For large blocks the header is checked before use. _Ptr must be 32-byte aligned, the
		// stored raw pointer must lie below it, and the distance between them must be 4 to 35
		// bytes, the range AllocateElements produces. Any mismatch ends in
		// _invalid_parameter_noinfo_noreturn.
		if (4096u <= _Count * _Sz)
		{
			if (((nint)_Ptr & 31) != 0)
			{
				_invalid_parameter_noinfo_noreturn();
			}
			uint num = (uint)(*(int*)((nint)_Ptr - 4));
			if (!(num < (nuint)(nint)_Ptr))
			{
				_invalid_parameter_noinfo_noreturn();
			}
			uint num2 = (uint)(int)((nint)_Ptr - (int)num);
			if (4u > num2)
			{
				_invalid_parameter_noinfo_noreturn();
			}
			if (num2 > 35u)
			{
				_invalid_parameter_noinfo_noreturn();
			}
			// From here on the raw pointer from the header replaces the aligned one, so delete
			// gets the address that @new returned.
			_Ptr = (void*)num;
		}
		delete(_Ptr);
	}

	internal unsafe static void DestroyStringAllocator(std.an* self)
	{
	}

	internal unsafe static void DestroyStringBuffer(std.ao._Bxty* self)
	{
	}

	internal unsafe static void AdoptStringPointer(std.ap* self, char** _Ptr)
	{
	}

	/// <summary>
	/// Groups the 40-byte records by the integer at offset 12 and returns one ActionEventAnswers
	/// per distinct value. The groups come out in ascending key order because SortedList keeps its
	/// keys sorted, and each group's Values keep the order of the records. An empty table returns
	/// null. Example: records (5,"a"), (2,"b"), (5,"c") give {2: ["b"]} then {5: ["a","c"]}.
	/// </summary>
	internal unsafe static ObbeRix.ActionEventAnswers[] ToActionEventAnswers(ActionRecordTable* self)
	{
		SortedList sortedList;
		int num;
		int num2;
		ArrayList arrayList;
		ObbeRix.ActionEventAnswers actionEventAnswers;
		std.ak* value;
		ActionRecordAccessor* ptr;
		int num4;
		int num5;
		string[] array;
		ObbeRix.ActionEventAnswers[] array2;
		char* ptr2;
		int num6;
		std.cd* ptr3;
		// The record vector sits 4 bytes into the table. Word 0 points at the first record and
		// word 1 one past the last, so (end - begin) / 40 is the record count: 120 bytes give 3
		// records.
		ActionRecordTable* ptr4 = (ActionRecordTable*)((nint)self + 4);
		ptr3 = (std.cd*)ptr4;
		num6 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 40;
		if (0 >= num6)
		{
			return null;
		}
		sortedList = new SortedList();
		num5 = 0;
		num4 = num6;
		do
		{
			ptr = (ActionRecordAccessor*)(num5 + *(int*)ptr4);
			// The SortedList indexer returns null for a missing key, which is how a new group is
			// detected and its list created.
			arrayList = (ArrayList)sortedList[(object)(*(int*)((nint)ptr + 12))];
			if (null == arrayList)
			{
				arrayList = new ArrayList();
				sortedList.Add((object)(*(int*)((nint)ptr + 12)), (object)arrayList);
			}
			value = (std.ak*)((nint)ptr + 16);
			// Reads the string field at offset 16 of the record. When the value at offset 20 of
			// that field is 8 or more, its first word points to the characters; otherwise the
			// characters sit inline at the start of the field. Either way new string(char*) stops
			// at the zero terminator. The other To... methods read their strings the same way.
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			arrayList.Add((object)new string(ptr2));
			// Advances the byte offset by the 40-byte stride while num4 counts the remaining
			// records down to 0.
			num5 = num5 + 40;
			num4--;
		}
		while ((uint)num4 > 0u);
		array2 = new ObbeRix.ActionEventAnswers[sortedList.Count];
		num = 0;
		if (0 < sortedList.Count)
		{
			do
			{
				actionEventAnswers = new ObbeRix.ActionEventAnswers();
				// SortedList.GetKey and GetByIndex with the same index return a key and its group,
				// so each answer gets its own values.
				actionEventAnswers.LegacyObjectTypeID = (int)sortedList.GetKey(num);
				arrayList = (ArrayList)sortedList.GetByIndex(num);
				array = new string[arrayList.Count];
				num2 = 0;
				if (0 < arrayList.Count)
				{
					do
					{
						array.SetValue(arrayList[num2], num2);
						num2 = num2 + 1;
					}
					while (num2 < arrayList.Count);
				}
				actionEventAnswers.Values = array;
				array2.SetValue((object)actionEventAnswers, num);
				num = num + 1;
			}
			while (num < sortedList.Count);
		}
		return array2;
	}

	/// <summary>
	/// Reads the statement pointer held in the first word and, when it is non-null, passes it to
	/// bpr with 1. A null word does nothing, and the word itself is left unchanged.
	/// </summary>
	internal unsafe static void ReleaseSelectStatementPtr(std.bw* self)
	{
		wps.CSelectStatement* ptr = (wps.CSelectStatement*)(*(int*)self);
		if (ptr != null)
		{
			bpr(ptr, 1u);
		}
	}

	/// <summary>
	/// Counts the UTF-16 units of the zero-terminated _Ptr and passes the pointer and that count to
	/// brj. Example: for "abc", ptr ends 6 bytes past _Ptr, and 6 &gt;&gt; 1 gives 3. An empty
	/// string passes 0 without scanning.
	/// </summary>
	internal unsafe static std.ak* AppendCString(std.ak* self, char* _Ptr)
	{
		char* ptr;
		uint num;
		if (*(ushort*)_Ptr == 0)
		{
			num = 0u;
		}
		else
		{
			ptr = _Ptr;
			do
			{
				ptr = (char*)((nint)ptr + 2);
			}
			while (*(short*)ptr != 0);
			num = (uint)(int)((nint)ptr - (nint)_Ptr >> 1);
		}
		return brj(self, _Ptr, num);
	}

	/// <summary>
	/// Frees the storage of a vector of 8-byte elements and zeroes its three words. The count
	/// passed to DeallocateElements comes from the capacity end at offset 8, not the used end at
	/// offset 4, so it matches the size allocated. A vector whose first word is 0 is left as it is.
	/// </summary>
	internal unsafe static void TidyBindColumnVector(std.al* self)
	{
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			DeallocateElements((void*)num, (uint)((int)((uint)(*(int*)((nint)self + 8)) - num) >> 3), 8u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	/// <summary>
	/// Copies the pointer into result and zeroes the source word, so afterwards only result refers
	/// to the statement.
	/// </summary>
	internal unsafe static std.bq* MoveSelectStatementPtr(std.bw* self, std.bq* result)
	{
		*(int*)result = *(int*)self;
		*(int*)self = 0;
		return result;
	}

	/// <summary>
	/// Writes word 1 of the vector (one past the last record) into result and returns result; the
	/// matching Begin method below writes word 0 instead. The other ...VectorBegin and ...VectorEnd
	/// pairs in this class follow the same pattern for their own vectors.
	/// </summary>
	internal unsafe static std.ce* ActionRecordVectorEnd(std.cd* self, std.ce* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.ce* ActionRecordVectorBegin(std.cd* self, std.ce* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Uses the same length scan as AppendCString, but passes the pointer and count to bou instead
	/// of brj.
	/// </summary>
	internal unsafe static std.ak* AssignCStringCopy(std.ak* self, char* _Ptr)
	{
		char* ptr;
		uint num;
		if (*(ushort*)_Ptr == 0)
		{
			num = 0u;
		}
		else
		{
			ptr = _Ptr;
			do
			{
				ptr = (char*)((nint)ptr + 2);
			}
			while (*(short*)ptr != 0);
			num = (uint)(int)((nint)ptr - (nint)_Ptr >> 1);
		}
		return bou(self, _Ptr, num);
	}

	/// <summary>
	/// Copies the four integers at offsets 0 to 12, then moves the string at offset 16 through
	/// MoveAssignString. The string's buffer therefore passes to self rather than being copied.
	/// </summary>
	internal unsafe static ActionRecordAccessor* MoveAssignActionRecord(ActionRecordAccessor* self, ActionRecordAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		*(int*)((nint)self + 12) = *(int*)((nint)other + 12);
		MoveAssignString((std.ak*)((nint)self + 16), (std.ak*)((nint)other + 16));
		return self;
	}

	/// <summary>
	/// Moves the string held in _Right into self. Afterwards the size at offset 16 and the value at
	/// offset 20 are copied over, and _Right is passed to bot with false and 0.
	/// </summary>
	internal unsafe static void MoveStringFrom(std.ak* self, std.ak* _Right)
	{
		// Values below 8 at offset 20 mean the characters are inline. So memmove copies size + 1
		// UTF-16 units, the text and its terminator: for size 3 that is 4 units, or 8 bytes.
		if ((uint)(*(int*)((nint)_Right + 20)) < 8u)
		{
			uint num = (uint)(*(int*)((nint)_Right + 16) + 1);
			if (num != 0u)
			{
				memmove((void*)self, (void*)_Right, num << 1);
			}
		}
		else
		{
			// Otherwise the heap pointer is taken over and _Right's pointer word is zeroed, so the
			// buffer is not referenced from both strings.
			if (self != null)
			{
				*(int*)self = *(int*)_Right;
			}
			*(int*)_Right = 0;
		}
		*(int*)((nint)self + 16) = *(int*)((nint)_Right + 16);
		*(int*)((nint)self + 20) = *(int*)((nint)_Right + 20);
		bot(_Right, false, 0u);
	}

	/// <summary>
	/// Skips self-assignment. Otherwise self is passed to bot with true and 0 before MoveStringFrom
	/// overwrites it.
	/// </summary>
	internal unsafe static std.ak* MoveAssignString(std.ak* self, std.ak* _Right)
	{
		if ((nint)self != (nint)_Right)
		{
			bot(self, true, 0u);
			MoveStringFrom(self, _Right);
		}
		return self;
	}

	/// <summary>
	/// Turns the statement into a bind request in place. The vector of 8-byte column entries at
	/// offset 32 supplies a count, written to offset 0, and its begin pointer, written to offset 4,
	/// and self is returned as the request. Example: begin 0x1000 and end 0x1018 hold 24 bytes, so
	/// 3 is written.
	/// </summary>
	internal unsafe static _AABINDREQ_stc* GetBindRequest(wps.CSelectStatement* self)
	{
		wps.CSelectStatement* ptr = (wps.CSelectStatement*)((nint)self + 32);
		std.al* ptr2;
		std.al* ptr3 = (std.al*)ptr;
		// Masking with -8 clears the low three bits, so a span under 8 bytes counts as empty and
		// yields null.
		if (0 == (*(int*)((nint)ptr3 + 4) - *(int*)ptr3 & -8))
		{
			return null;
		}
		ptr2 = (std.al*)ptr;
		*(int*)self = *(int*)((nint)ptr2 + 4) - *(int*)ptr2 >> 3;
		*(int*)((nint)self + 4) = *(int*)ptr;
		return (_AABINDREQ_stc*)self;
	}

	/// <summary>
	/// Uses the same scan and brj call as AppendCString: "xy" passes a count of 2, and an empty
	/// string passes 0.
	/// </summary>
	internal unsafe static std.ak* AppendCStringCopy(std.ak* self, char* _Ptr)
	{
		char* ptr;
		uint num;
		if (*(ushort*)_Ptr == 0)
		{
			num = 0u;
		}
		else
		{
			ptr = _Ptr;
			do
			{
				ptr = (char*)((nint)ptr + 2);
			}
			while (*(short*)ptr != 0);
			num = (uint)(int)((nint)ptr - (nint)_Ptr >> 1);
		}
		return brj(self, _Ptr, num);
	}

	/// <summary>
	/// Releases the HGLOBAL held in the first word through Marshal.FreeHGlobal, but only when that
	/// word is non-zero.
	/// </summary>
	internal unsafe static void FreeNativeString(nativeStr* self)
	{
		uint num = (uint)(*(int*)self);
		if (0u != num)
		{
			Marshal.FreeHGlobal((IntPtr)num);
		}
	}

	/// <summary>
	/// Same scan as AssignCStringCopy, with the result passed to bou.
	/// </summary>
	internal unsafe static std.ak* AssignCString(std.ak* self, char* _Ptr)
	{
		char* ptr;
		uint num;
		if (*(ushort*)_Ptr == 0)
		{
			num = 0u;
		}
		else
		{
			ptr = _Ptr;
			do
			{
				ptr = (char*)((nint)ptr + 2);
			}
			while (*(short*)ptr != 0);
			num = (uint)(int)((nint)ptr - (nint)_Ptr >> 1);
		}
		return bou(self, _Ptr, num);
	}

	internal unsafe static std.cz* VectorEndA(std.cy* self, std.cz* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.cz* VectorBeginA(std.cy* self, std.cz* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static std.da* VectorEndB(std.cs* self, std.da* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.da* VectorBeginB(std.cs* self, std.da* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Move-assigns the 32-byte records in [_First, _Last) to _Dest, front to back. It returns one
	/// past the last record written, or _Dest for an empty range. num is _First minus _Dest, so ptr
	/// + num addresses the source record that matches ptr. Because copying runs front to back, an
	/// overlapping destination must start at or before _First.
	/// </summary>
	internal unsafe static ClobAccessor* MoveClobRange(ClobAccessor* _First, ClobAccessor* _Last, ClobAccessor* _Dest)
	{
		ClobAccessor* ptr = _Dest;
		ClobAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				*(int*)ptr = *(int*)ptr2;
				*(int*)((nint)ptr + 4) = *(int*)((nint)ptr + num + 4);
				MoveAssignString((std.ak*)((nint)ptr + 8), (std.ak*)((nint)ptr2 + 8));
				ptr = (ClobAccessor*)((nint)ptr + 32);
				ptr2 = (ClobAccessor*)((nint)ptr2 + 32);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// Copies the integers at offsets 0, 4, 8, 36 and 40 and moves the string at 12. The string
	/// field fills the space up to offset 36.
	/// </summary>
	internal unsafe static ConditionAccessor* MoveAssignCondition(ConditionAccessor* self, ConditionAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		MoveAssignString((std.ak*)((nint)self + 12), (std.ak*)((nint)other + 12));
		*(int*)((nint)self + 36) = *(int*)((nint)other + 36);
		*(int*)((nint)self + 40) = *(int*)((nint)other + 40);
		return self;
	}

	/// <summary>
	/// Copies each 60-byte record into a ContainerTreeNodeItem: ID from offset 0, ProjectGuid and
	/// Name from the strings at 4 and 28, ParentID from 52 and NodeID from 56. Returns null, not an
	/// empty array, when the table has no records.
	/// </summary>
	internal unsafe static ObbeRix.ContainerTreeNodeItem[] ToContainerTreeNodeItems(ContainerTreeNodeTable* self)
	{
		ObbeRix.ContainerTreeNodeItem containerTreeNodeItem;
		ContainerTreeNodeAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		int num2;
		int num3;
		char* ptr2;
		char* ptr3;
		ObbeRix.ContainerTreeNodeItem[] array;
		std.dt* ptr4;
		ContainerTreeNodeTable* ptr5 = (ContainerTreeNodeTable*)((nint)self + 4);
		ptr4 = (std.dt*)ptr5;
		num3 = (*(int*)((nint)ptr4 + 4) - *(int*)ptr4) / 60;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.ContainerTreeNodeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (ContainerTreeNodeAccessor*)(num2 + *(int*)ptr5);
			containerTreeNodeItem = new ObbeRix.ContainerTreeNodeItem();
			containerTreeNodeItem.ID = *(int*)ptr;
			value = (std.ak*)((nint)ptr + 4);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			containerTreeNodeItem.ProjectGuid = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 28);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			containerTreeNodeItem.Name = new string(ptr3);
			containerTreeNodeItem.ParentID = *(int*)((nint)ptr + 52);
			containerTreeNodeItem.NodeID = *(int*)((nint)ptr + 56);
			array.SetValue((object)containerTreeNodeItem, num);
			num = num + 1;
			num2 = num2 + 60;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Builds a tree from the flat items. With a null parent it creates a root whose me stays null,
	/// adds each item whose ID equals its ParentID as a top-level child, and fills each one through
	/// a recursive call; only that call returns the root. With a parent it adds the matching
	/// children depth-first and returns null. Null or empty items return null. Example: {1,1},
	/// {2,1}, {3,2} give root, then 1, then 2, then 3.
	/// </summary>
	internal unsafe static ObbeRix.LocalTreeNodeItem BuildContainerTree(ContainerTreeNodeTable* self, ObbeRix.ContainerTreeNodeItem[] items, ObbeRix.LocalTreeNodeItem parent, SortedList controlList)
	{
		if (null != items && 0 != items.Length)
		{
			int num;
			int num2;
			ObbeRix.LocalTreeNodeItem localTreeNodeItem;
			ObbeRix.LocalTreeNodeItem localTreeNodeItem2;
			if (null != parent)
			{
				// A recursive call needs controlList; a null one throws through ThrowAAAException.
				if (controlList == null)
				{
					ObbeRix.DMDatabase.ThrowAAAException();
				}
				// Each node ID is recorded in controlList when it becomes a parent, and seeing the
				// same ID again throws. Example: {1,1}, {2,1}, {2,1} place ID 2 under node 1
				// twice, so the second visit throws.
				if (controlList.Contains((object)parent.me.ID))
				{
					ObbeRix.DMDatabase.ThrowAAAException();
				}
				controlList.Add((object)parent.me.ID, (object)parent);
				num = 0;
				if (0 < items.Length)
				{
					do
					{
						// Excluding self-parented items keeps a top-level item from being found
						// again as its own child. The null-parent branch has already placed those
						// items.
						if (items[num].ParentID != items[num].ID && parent.me.ID == items[num].ParentID)
						{
							localTreeNodeItem = new ObbeRix.LocalTreeNodeItem();
							localTreeNodeItem.me = items[num];
							localTreeNodeItem.parent = parent;
							localTreeNodeItem.children = new ArrayList();
							parent.children.Add((object)localTreeNodeItem);
							BuildContainerTree(self, items, localTreeNodeItem, controlList);
						}
						num = num + 1;
					}
					while (num < items.Length);
				}
				return null;
			}
			// The root's children list is created here, but the root is never recorded in
			// sortedList. All top-level subtrees share one sortedList, so an ID repeated across
			// two of them also throws.
			ObbeRix.LocalTreeNodeItem localTreeNodeItem3 = new ObbeRix.LocalTreeNodeItem();
			localTreeNodeItem3.children = new ArrayList();
			SortedList sortedList = new SortedList();
			num2 = 0;
			if (0 < items.Length)
			{
				do
				{
					if (items[num2].ID == items[num2].ParentID)
					{
						localTreeNodeItem2 = new ObbeRix.LocalTreeNodeItem();
						localTreeNodeItem2.me = items[num2];
						localTreeNodeItem2.parent = localTreeNodeItem3;
						localTreeNodeItem2.children = new ArrayList();
						localTreeNodeItem3.children.Add((object)localTreeNodeItem2);
						BuildContainerTree(self, items, localTreeNodeItem2, sortedList);
					}
					num2 = num2 + 1;
				}
				while (num2 < items.Length);
			}
			return localTreeNodeItem3;
		}
		return null;
	}

	/// <summary>
	/// Appends the me item of every node below parent to list in depth-first pre-order; parent's
	/// own item is not added. The for loop's iterator expression makes the recursive call after
	/// each Add, so each node comes right before its subtree. Example: children A (with child A1)
	/// and B yield A, A1, B. A null parent or list adds nothing.
	/// </summary>
	internal unsafe static void CollectContainerTreeItems(ContainerTreeNodeTable* self, ObbeRix.LocalTreeNodeItem parent, ArrayList list)
	{
		ObbeRix.LocalTreeNodeItem localTreeNodeItem;
		if (null != parent && null != list)
		{
			IEnumerator enumerator = parent.children.GetEnumerator();
			IDisposable disposable;
			try
			{
				for (; enumerator.MoveNext(); CollectContainerTreeItems(self, localTreeNodeItem, list))
				{
					localTreeNodeItem = (ObbeRix.LocalTreeNodeItem)enumerator.Current;
					list.Add((object)localTreeNodeItem.me);
				}
			}
			finally
			{
				// The enumerator is disposed if it implements IDisposable, including when a
				// recursive call throws.
				disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
	}

	/// <summary>
	/// Walks down from root one path segment at a time, comparing upper-cased names so matching
	/// ignores case. The path is split on '/' and empty segments are skipped, so "/Proj//Sub/"
	/// walks PROJ and then SUB. The first child whose name matches is taken, and a segment with no
	/// match returns null. An empty path returns root itself.
	/// </summary>
	internal unsafe static ObbeRix.LocalTreeNodeItem FindContainerNodeByPath(ContainerTreeNodeTable* self, ObbeRix.LocalTreeNodeItem root, string path)
	{
		if (null == root)
		{
			return null;
		}
		int num6;
		string[] array;
		IEnumerator enumerator;
		ObbeRix.LocalTreeNodeItem localTreeNodeItem;
		ObbeRix.LocalTreeNodeItem localTreeNodeItem2;
		IDisposable disposable;
		ObbeRix.LocalTreeNodeItem localTreeNodeItem3;
		char[] array2 = new char[1];
		array2[0] = '/';
		array = path.ToUpper().Split(array2);
		if (0 == array.Length)
		{
			return root;
		}
		localTreeNodeItem3 = root;
		for (num6 = 0; num6 < array.Length; num6++)
		{
			if (0 != array[num6].Length)
			{
				localTreeNodeItem = null;
				enumerator = localTreeNodeItem3.children.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						localTreeNodeItem2 = (ObbeRix.LocalTreeNodeItem)enumerator.Current;
						if (localTreeNodeItem2.me.Name.ToUpper() == array[num6])
						{
							localTreeNodeItem = localTreeNodeItem2;
							break;
						}
					}
				}
				finally
				{
					disposable = enumerator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
				if (null == localTreeNodeItem)
				{
					return null;
				}
				localTreeNodeItem3 = localTreeNodeItem;
			}
		}
		return localTreeNodeItem3;
	}

	/// <summary>
	/// Searches depth-first in pre-order for the first node whose item ID equals id, checking root
	/// before its children. The root built by BuildContainerTree has a null me, so it is skipped
	/// instead of dereferenced. A null root, or no match anywhere, returns null.
	/// </summary>
	internal unsafe static ObbeRix.LocalTreeNodeItem FindContainerNodeById(ContainerTreeNodeTable* self, ObbeRix.LocalTreeNodeItem root, int id)
	{
		if (null == root)
		{
			return null;
		}
		IEnumerator enumerator;
		IDisposable disposable;
		ObbeRix.LocalTreeNodeItem localTreeNodeItem;
		ObbeRix.ContainerTreeNodeItem me = root.me;
		if (null != me && id == me.ID)
		{
			return root;
		}
		enumerator = root.children.GetEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				ObbeRix.LocalTreeNodeItem localTreeNodeItem2 = (ObbeRix.LocalTreeNodeItem)enumerator.Current;
				localTreeNodeItem = FindContainerNodeById(self, localTreeNodeItem2, id);
				if (null != localTreeNodeItem)
				{
					return localTreeNodeItem;
				}
			}
		}
		finally
		{
			disposable = enumerator as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		return null;
	}

	/// <summary>
	/// Writes the commit outcome into result and returns result. If the byte at offset 1 is 0 there
	/// is nothing to commit, so the result is 1. If it is set but the byte at offset 0 is not 1,
	/// the result is 0 and no commit is attempted. Otherwise the result comes from
	/// aaOApi_UtilityCommit.
	/// </summary>
	internal unsafe static Bentley.ProjectWise.AAApi.Utils.BOOLStatus* CommitTransaction(Bentley.ProjectWise.Utils.du* self, Bentley.ProjectWise.AAApi.Utils.BOOLStatus* result)
	{
		if (*(byte*)((nint)self + 1) == 0)
		{
			*(int*)result = 1;
		}
		else if (*(byte*)self != 1)
		{
			*(int*)result = 0;
		}
		else
		{
			*(int*)result = aaOApi_UtilityCommit();
		}
		// Only a result of 1 clears the byte at offset 1. After a successful commit, repeat calls
		// return 1 without committing again; a failed commit leaves the byte set for a later call.
		if (1 == *(int*)result)
		{
			*(sbyte*)((nint)self + 1) = 0;
		}
		return result;
	}

	/// <summary>
	/// Calls bvf on each 60-byte record from begin to end, then frees the storage sized by the
	/// capacity end at offset 8 and zeroes all three words. A vector with a null begin is left as
	/// it is.
	/// </summary>
	internal unsafe static void TidyContainerTreeNodeVector(std.dt* self)
	{
		ContainerTreeNodeAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			ContainerTreeNodeAccessor* ptr2 = (ContainerTreeNodeAccessor*)(*(int*)((nint)self + 4));
			ptr = (ContainerTreeNodeAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					bvf(ptr);
					ptr = (ContainerTreeNodeAccessor*)((nint)ptr + 60);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 60), 60u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.dx* ContainerTreeNodeVectorEnd(std.dt* self, std.dx* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.dx* ContainerTreeNodeVectorBegin(std.dt* self, std.dx* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Calls bvf on every record but keeps the storage: only the end word is reset to begin, so the
	/// capacity stays the same.
	/// </summary>
	internal unsafe static void ClearContainerTreeNodeVector(std.dt* self)
	{
		ContainerTreeNodeAccessor* ptr;
		ContainerTreeNodeAccessor* ptr2 = (ContainerTreeNodeAccessor*)(*(int*)((nint)self + 4));
		ptr = (ContainerTreeNodeAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				bvf(ptr);
				ptr = (ContainerTreeNodeAccessor*)((nint)ptr + 60);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	/// <summary>
	/// Removes the last _Count records: bvf runs on each record from end - 60 * _Count up to end,
	/// and then end moves back. Example: end 0x2000 with _Count 2 leaves end at 0x1F88. _Count must
	/// not exceed the record count; 0 changes nothing.
	/// </summary>
	internal unsafe static void PopContainerTreeNodes(std.dt* self, uint _Count)
	{
		ContainerTreeNodeAccessor* ptr;
		ContainerTreeNodeAccessor* ptr2;
		ContainerTreeNodeAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (ContainerTreeNodeAccessor*)(num - (int)(_Count * 60u));
		ptr3 = (ContainerTreeNodeAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				bvf(ptr);
				ptr = (ContainerTreeNodeAccessor*)((nint)ptr + 60);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Moves field by field in the layout ToContainerTreeNodeItems reads. ID is copied, the strings
	/// at 4 and 28 are moved, and ParentID and NodeID at 52 and 56 are copied.
	/// </summary>
	internal unsafe static ContainerTreeNodeAccessor* MoveAssignContainerTreeNode(ContainerTreeNodeAccessor* self, ContainerTreeNodeAccessor* other)
	{
		*(int*)self = *(int*)other;
		MoveAssignString((std.ak*)((nint)self + 4), (std.ak*)((nint)other + 4));
		MoveAssignString((std.ak*)((nint)self + 28), (std.ak*)((nint)other + 28));
		*(int*)((nint)self + 52) = *(int*)((nint)other + 52);
		*(int*)((nint)self + 56) = *(int*)((nint)other + 56);
		return self;
	}

	/// <summary>
	/// Passes the bookmark id held in the first word to aaApi_RemoveErrorStackBookmark and ignores
	/// what that call returns.
	/// </summary>
	internal unsafe static void RemoveErrorBookmark(Bentley.ProjectWise.AAApi.Utils.AAApiErrorLock* self)
	{
		aaApi_RemoveErrorStackBookmark(*(int*)self);
	}

	/// <summary>
	/// Makes hDatasource active and returns the handle that ends up active. On the first call after
	/// RestoreDatasource or zeroing, the byte at offset 8 is 0: the active handle is saved at
	/// offset 4 and the byte set. Later calls keep that first saved handle. The request is stored
	/// at offset 0, and activation is skipped if that handle is already active.
	/// </summary>
	internal unsafe static void* SwitchDatasource(aac.CDatasourceSwitch* self, void* hDatasource)
	{
		if (*(byte*)((nint)self + 8) == 0)
		{
			*(int*)((nint)self + 4) = (int)aaApi_GetActiveDatasource();
			*(sbyte*)((nint)self + 8) = 1;
		}
		*(int*)self = (int)hDatasource;
		uint num = (uint)(*(int*)self);
		if (!((nint)aaApi_GetActiveDatasource() != (nint)(nuint)num))
		{
			return (void*)num;
		}
		return aaApi_ActivateDatasourceByHandle((void*)num);
	}

	/// <summary>
	/// Reactivates the handle saved by the first SwitchDatasource when it differs from the last
	/// requested handle. It then zeroes both handles and the saved flag so the next
	/// SwitchDatasource saves afresh. The comparison is with the stored request, not with whatever
	/// is active at that moment.
	/// </summary>
	internal unsafe static void RestoreDatasource(aac.CDatasourceSwitch* self)
	{
		uint num = (uint)(*(int*)((nint)self + 4));
		if ((int)num != *(int*)self)
		{
			aaApi_ActivateDatasourceByHandle((void*)num);
		}
		*(int*)self = 0;
		*(int*)((nint)self + 4) = 0;
		*(sbyte*)((nint)self + 8) = 0;
	}

	/// <summary>
	/// Reads 32-byte records, so the byte span &gt;&gt; 5 is the count: 256 bytes give 8.
	/// ObjectType comes from offset 0, the 16-byte native GUID at 4 goes through clrGuidFromNative,
	/// and MemberType, MemberID and Mask come from 20, 24 and 28. The enum fields are cast straight
	/// from the stored integers. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.DMAccessItem[] ToDMAccessItems(DMAccessTable* self)
	{
		ObbeRix.DMAccessItem dmaccessItem;
		DMAccessItemAccessor* ptr;
		int num;
		int num2;
		int num3;
		ObbeRix.DMAccessItem[] array;
		std.el* ptr2;
		DMAccessTable* ptr3 = (DMAccessTable*)((nint)self + 4);
		ptr2 = (std.el*)ptr3;
		num3 = (*(int*)((nint)ptr2 + 4) - *(int*)ptr2 >> 5);
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.DMAccessItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (DMAccessItemAccessor*)(num2 + *(int*)ptr3);
			dmaccessItem = new ObbeRix.DMAccessItem();
			dmaccessItem.ObjectType = (ObbeRix.DMAccessObjectType)(*(int*)ptr);
			dmaccessItem.ObjectGuid = clrGuidFromNative((_GUID*)((nint)ptr + 4));
			dmaccessItem.MemberType = (ObbeRix.DMAccessMemberType)(*(int*)((nint)ptr + 20));
			dmaccessItem.MemberID = *(int*)((nint)ptr + 24);
			dmaccessItem.Mask = (ObbeRix.DMAccessRightFlags)(*(int*)((nint)ptr + 28));
			array.SetValue((object)dmaccessItem, num);
			num = num + 1;
			num2 = num2 + 32;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Frees the pointer at offset 4 through aaApi_Free only when the owner byte at offset 0 is set
	/// and the pointer is non-zero, then clears that byte. The pointer word is zeroed in every
	/// case, so a second call frees nothing. The other ReleaseApiMemory overloads and FreeApiMemory
	/// repeat this for their own holder types.
	/// </summary>
	internal unsafe static void ReleaseApiMemory(Bentley.ProjectWise.AAApi.Utils.eg* self)
	{
		if (*(byte*)self != 0)
		{
			uint num = (uint)(*(int*)((nint)self + 4));
			if (0u != num)
			{
				aaApi_Free((void*)num);
			}
			*(sbyte*)self = 0;
		}
		*(int*)((nint)self + 4) = 0;
	}

	internal unsafe static void ReleaseApiMemory(Bentley.ProjectWise.Utils.eh* self)
	{
		if (*(byte*)self != 0)
		{
			uint num = (uint)(*(int*)((nint)self + 4));
			if (0u != num)
			{
				aaApi_Free((void*)num);
			}
			*(sbyte*)self = 0;
		}
		*(int*)((nint)self + 4) = 0;
	}

	internal unsafe static std.ei* AccessTreeBegin(std.ek* self, std.ei* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void FreeApiMemory(Bentley.ProjectWise.Utils.eh* self)
	{
		if (*(byte*)self != 0)
		{
			uint num = (uint)(*(int*)((nint)self + 4));
			if (0u != num)
			{
				aaApi_Free((void*)num);
			}
			*(sbyte*)self = 0;
		}
		*(int*)((nint)self + 4) = 0;
	}

	/// <summary>
	/// Frees the single 24-byte block held in the first word. One element of 24 bytes is far below
	/// 4096, so the plain delete path is taken.
	/// </summary>
	internal unsafe static void DeallocateTreeNodeHolder(std.eo* self)
	{
		DeallocateElements((void*)(*(int*)self), 1u, 24u);
	}

	/// <summary>
	/// Frees the 32-byte records and zeroes the three words; unlike the tidy methods with string
	/// records, no per-record helper runs first.
	/// </summary>
	internal unsafe static void TidyDMAccessVector(std.el* self)
	{
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			DeallocateElements((void*)num, (uint)((int)((uint)(*(int*)((nint)self + 8)) - num) >> 5), 32u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	/// <summary>
	/// Zeroes both words before calling byj, then stores the value it returns as the first word.
	/// </summary>
	internal unsafe static std.eo* ConstructTreeHead(std.eo* self, std.ep* _Parg)
	{
		*(int*)self = 0;
		*(int*)((nint)self + 4) = 0;
		*(int*)self = byj(self);
		return self;
	}

	internal unsafe static void DestroyTreeAllocator(std.es* self)
	{
	}

	internal unsafe static void OrphanAccessRange(std.el* self, DMAccessItemAccessor* _First, DMAccessItemAccessor* _Last)
	{
	}

	/// <summary>
	/// Frees a subtree of 24-byte nodes. A non-zero byte at offset 13 marks a node where the walk
	/// stops without freeing anything. For any other node, the subtree at offset 8 is erased
	/// recursively, then the next node is read from offset 0 before the current one is freed.
	/// Recursion follows only the offset-8 links; the offset-0 links are walked in the loop.
	/// </summary>
	internal unsafe static void EraseTreeNodes(std.ek* self, std.en* _Rootnode)
	{
		std.en* ptr = _Rootnode;
		if (*(sbyte*)((nint)_Rootnode + 13) == 0)
		{
			do
			{
				EraseTreeNodes(self, (std.en*)(*(int*)((nint)ptr + 8)));
				ptr = (std.en*)(*(int*)ptr);
				DeallocateElements((void*)_Rootnode, 1u, 24u);
				_Rootnode = ptr;
			}
			while (*(sbyte*)((nint)ptr + 13) == 0);
		}
	}

	internal unsafe static std.eu* DMAccessVectorEnd(std.el* self, std.eu* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.eu* DMAccessVectorBegin(std.el* self, std.eu* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Copies the bytes of [_First, _Last) to _Dest with memmove, so overlapping ranges are copied
	/// correctly. It returns _Dest advanced by the same number of bytes.
	/// </summary>
	internal unsafe static DMAccessItemAccessor* CopyDMAccessRange(DMAccessItemAccessor* _First, DMAccessItemAccessor* _Last, DMAccessItemAccessor* _Dest)
	{
		uint num = (uint)(int)((nint)_Last - (nint)_First);
		memmove((void*)_Dest, (void*)_First, num);
		return (DMAccessItemAccessor*)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Compares the two GUIDs byte by byte, returning 0 at the first difference and 1 when all 16
	/// bytes match. num counts down from 16 and reaches 1 just as the sixteenth pair has matched.
	/// </summary>
	internal unsafe static int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
	{
		byte* ptr1 = (byte*)rguid1;
		byte* ptr2 = (byte*)rguid2;
		uint num = 16u;
		while (*ptr1 == *ptr2)
		{
			if (num == 1u)
			{
				return 1;
			}
			num--;
			ptr1++;
			ptr2++;
		}
		return 0;
	}

	internal static int DefaultSeqOffset()
	{
		return 1;
	}

	internal unsafe static void ReleaseApiMemory(Bentley.ProjectWise.AAApi.Utils.fb* self)
	{
		if (*(byte*)self != 0)
		{
			uint num = (uint)(*(int*)((nint)self + 4));
			if (0u != num)
			{
				aaApi_Free((void*)num);
			}
			*(sbyte*)self = 0;
		}
		*(int*)((nint)self + 4) = 0;
	}

	internal unsafe static void ReleaseApiMemory(Bentley.ProjectWise.Utils.fm* self)
	{
		if (*(byte*)self != 0)
		{
			uint num = (uint)(*(int*)((nint)self + 4));
			if (0u != num)
			{
				aaApi_Free((void*)num);
			}
			*(sbyte*)self = 0;
		}
		*(int*)((nint)self + 4) = 0;
	}

	/// <summary>
	/// Returns 1 when any of the four integers at offsets 0, 4, 8 and 12 differs, and 0 when all
	/// four match. VersionEquals below always returns the opposite value.
	/// </summary>
	internal unsafe static int VersionDiffers(wps.fa* self, wps.fa* version)
	{
		int result;
		if (*(int*)self != *(int*)version || *(int*)((nint)self + 4) != *(int*)((nint)version + 4) || *(int*)((nint)self + 8) != *(int*)((nint)version + 8) || *(int*)((nint)self + 12) != *(int*)((nint)version + 12))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return result;
	}

	internal unsafe static int VersionEquals(wps.fa* self, wps.fa* version)
	{
		int result;
		if (*(int*)self == *(int*)version && *(int*)((nint)self + 4) == *(int*)((nint)version + 4) && *(int*)((nint)self + 8) == *(int*)((nint)version + 8) && *(int*)((nint)self + 12) == *(int*)((nint)version + 12))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return result;
	}

	/// <summary>
	/// Uses the same tidy sequence as TidyContainerTreeNodeVector, with 56-byte records and cmr as
	/// the per-record helper. The three Tidy methods after it use 104 bytes with cms, 84 with cmu
	/// and 52 with cmv.
	/// </summary>
	internal unsafe static void TidyLegacyObjectSetupVector(std.fo* self)
	{
		LegacyObjectSetupAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			LegacyObjectSetupAccessor* ptr2 = (LegacyObjectSetupAccessor*)(*(int*)((nint)self + 4));
			ptr = (LegacyObjectSetupAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					cmr(ptr);
					ptr = (LegacyObjectSetupAccessor*)((nint)ptr + 56);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 56), 56u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static void TidyLegacyObjectTypeVector(std.fp* self)
	{
		LegacyObjectTypeAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			LegacyObjectTypeAccessor* ptr2 = (LegacyObjectTypeAccessor*)(*(int*)((nint)self + 4));
			ptr = (LegacyObjectTypeAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					cms(ptr);
					ptr = (LegacyObjectTypeAccessor*)((nint)ptr + 104);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 104), 104u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static void TidyNodeTypeVector(std.fr* self)
	{
		NodeTypeAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			NodeTypeAccessor* ptr2 = (NodeTypeAccessor*)(*(int*)((nint)self + 4));
			ptr = (NodeTypeAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					cmu(ptr);
					ptr = (NodeTypeAccessor*)((nint)ptr + 84);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 84), 84u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static void TidyNodeStatusVector(std.fs* self)
	{
		NodeStatusAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			NodeStatusAccessor* ptr2 = (NodeStatusAccessor*)(*(int*)((nint)self + 4));
			ptr = (NodeStatusAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					cmv(ptr);
					ptr = (NodeStatusAccessor*)((nint)ptr + 52);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 52), 52u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	/// <summary>
	/// Shrinking, or keeping the size, stores the new size at offset 16 and writes a zero
	/// terminator at that index in whichever buffer is active. Example: size 5 resized to 3 stores
	/// 3 and writes 0 at index 3. Growing passes the number of extra characters and _Ch to brj.
	/// </summary>
	internal unsafe static void ResizeString(std.ak* self, uint _Newsize, [MarshalAs(UnmanagedType.U2)] char _Ch)
	{
		char* ptr;
		uint num = (uint)(*(int*)((nint)self + 16));
		if (_Newsize <= num)
		{
			*(int*)((nint)self + 16) = (int)_Newsize;
			if (8u <= (uint)(*(int*)((nint)self + 20)))
			{
				ptr = (char*)(*(int*)self);
			}
			else
			{
				ptr = (char*)self;
			}
			*(short*)((int)(_Newsize * 2u) + (nint)ptr) = 0;
		}
		else
		{
			brj(self, _Newsize - num, _Ch);
		}
	}

	/// <summary>
	/// Writes _Ch into _Count consecutive UTF-16 units starting at index _Off of the active buffer.
	/// The size and terminator are not touched, so _Off + _Count must stay inside the buffer. A
	/// count of 1 is a single store, and 0 writes nothing.
	/// </summary>
	internal unsafe static void FillString(std.ak* self, uint _Off, uint _Count, [MarshalAs(UnmanagedType.U2)] char _Ch)
	{
		char* ptr;
		uint num;
		char* ptr2;
		if (_Count == 1u)
		{
			char* ptr3;
			if (8u <= (uint)(*(int*)((nint)self + 20)))
			{
				ptr3 = (char*)(*(int*)self);
			}
			else
			{
				ptr3 = (char*)self;
			}
			*(char*)((int)(_Off * 2u) + (nint)ptr3) = _Ch;
		}
		else
		{
			if (8u <= (uint)(*(int*)((nint)self + 20)))
			{
				ptr2 = (char*)(*(int*)self);
			}
			else
			{
				ptr2 = (char*)self;
			}
			num = _Count;
			ptr = (char*)((int)(_Off * 2u) + (nint)ptr2);
			if (0u < _Count)
			{
				do
				{
					*ptr = _Ch;
					ptr = (char*)((nint)ptr + 2);
					num = num - 1u;
				}
				while (num > 0u);
			}
		}
	}

	/// <summary>
	/// Reads 12-byte records of three integers: FromNodeType, ToNodeType and LinkTypeID. A 36-byte
	/// span gives 3 items, and an empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.DefaulLinkTypeItem[] ToDefaultLinkTypeItems(DefaulLinkTypeTable* self)
	{
		ObbeRix.DefaulLinkTypeItem defaulLinkTypeItem;
		int num;
		DefaultLinkTypeAccessor* ptr;
		int num2;
		int num3;
		ObbeRix.DefaulLinkTypeItem[] array;
		std.ih* ptr2;
		DefaulLinkTypeTable* ptr3 = (DefaulLinkTypeTable*)((nint)self + 4);
		ptr2 = (std.ih*)ptr3;
		num3 = (*(int*)((nint)ptr2 + 4) - *(int*)ptr2) / 12;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.DefaulLinkTypeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (DefaultLinkTypeAccessor*)(num2 + *(int*)ptr3);
			defaulLinkTypeItem = new ObbeRix.DefaulLinkTypeItem();
			defaulLinkTypeItem.FromNodeType = *(int*)ptr;
			defaulLinkTypeItem.ToNodeType = *(int*)((nint)ptr + 4);
			defaulLinkTypeItem.LinkTypeID = *(int*)((nint)ptr + 8);
			array.SetValue((object)defaulLinkTypeItem, num);
			num = num + 1;
			num2 = num2 + 12;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Frees 12-byte records without calling any per-record helper, then zeroes the three words. A
	/// vector whose first word is 0 is left untouched.
	/// </summary>
	internal unsafe static void TidyDefaultLinkTypeVector(std.ih* self)
	{
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 12), 12u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.ik* DefaultLinkTypeVectorEnd(std.ih* self, std.ik* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.ik* DefaultLinkTypeVectorBegin(std.ih* self, std.ik* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Copies the range with memmove exactly as CopyDMAccessRange does, returning _Dest advanced by
	/// the byte span.
	/// </summary>
	internal unsafe static DefaultLinkTypeAccessor* CopyDefaultLinkTypeRange(DefaultLinkTypeAccessor* _First, DefaultLinkTypeAccessor* _Last, DefaultLinkTypeAccessor* _Dest)
	{
		uint num = (uint)(int)((nint)_Last - (nint)_First);
		memmove((void*)_Dest, (void*)_First, num);
		return (DefaultLinkTypeAccessor*)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Reads 128-byte records, so the span &gt;&gt; 7 is the count. ID is at offset 0 and
	/// AutomaticRoot at 100. Type, Name, GuidID, RevisionScheme and ProjectGuid come from the
	/// strings at 4, 28, 52, 76 and 104. The locals ptr4 and value3 are reused for later strings,
	/// and each is reassigned before it is read again.
	/// </summary>
	internal unsafe static ObbeRix.DesignMapItem[] ToDesignMapItems(DesignMapTable* self)
	{
		ObbeRix.DesignMapItem designMapItem;
		DesignMapAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		std.ak* value3;
		std.ak* value4;
		int num2;
		char* ptr2;
		char* ptr3;
		char* ptr4;
		ObbeRix.DesignMapItem[] array;
		std.ix* ptr5;
		DesignMapTable* ptr6 = (DesignMapTable*)((nint)self + 4);
		ptr5 = (std.ix*)ptr6;
		int num3 = (*(int*)((nint)ptr5 + 4) - *(int*)ptr5) >> 7;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.DesignMapItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (DesignMapAccessor*)(num2 + *(int*)ptr6);
			designMapItem = new ObbeRix.DesignMapItem();
			designMapItem.ID = *(int*)ptr;
			value = (std.ak*)((nint)ptr + 4);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			designMapItem.Type = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 28);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			designMapItem.Name = new string(ptr3);
			value3 = (std.ak*)((nint)ptr + 52);
			if (8u <= (uint)(*(int*)((nint)value3 + 20)))
			{
				ptr4 = (char*)(*(int*)value3);
			}
			else
			{
				ptr4 = (char*)value3;
			}
			designMapItem.GuidID = new string(ptr4);
			value4 = (std.ak*)((nint)ptr + 76);
			if (8u <= (uint)(*(int*)((nint)value4 + 20)))
			{
				ptr4 = (char*)(*(int*)value4);
			}
			else
			{
				ptr4 = (char*)value4;
			}
			designMapItem.RevisionScheme = new string(ptr4);
			designMapItem.AutomaticRoot = *(int*)((nint)ptr + 100);
			value3 = (std.ak*)((nint)ptr + 104);
			if (8u <= (uint)(*(int*)((nint)value3 + 20)))
			{
				ptr4 = (char*)(*(int*)value3);
			}
			else
			{
				ptr4 = (char*)value3;
			}
			designMapItem.ProjectGuid = new string(ptr4);
			array.SetValue((object)designMapItem, num);
			num = num + 1;
			num2 = num2 + 128;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Calls com on each 128-byte record, then frees the block; the count comes from (capacity end
	/// - begin) &gt;&gt; 7.
	/// </summary>
	internal unsafe static void TidyDesignMapVector(std.ix* self)
	{
		DesignMapAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			DesignMapAccessor* ptr2 = (DesignMapAccessor*)(*(int*)((nint)self + 4));
			ptr = (DesignMapAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					com(ptr);
					ptr = (DesignMapAccessor*)((nint)ptr + 128);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((int)((uint)(*(int*)((nint)self + 8)) - num) >> 7), 128u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static void TidyDesignMapNodeVector(std.iy* self)
	{
		DesignMapNodeAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			DesignMapNodeAccessor* ptr2 = (DesignMapNodeAccessor*)(*(int*)((nint)self + 4));
			ptr = (DesignMapNodeAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					cry(ptr);
					ptr = (DesignMapNodeAccessor*)((nint)ptr + 60);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 60), 60u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.jl* DesignMapVectorEnd(std.ix* self, std.jl* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.jl* DesignMapVectorBegin(std.ix* self, std.jl* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static std.jm* DesignMapLinkVectorEnd(std.iz* self, std.jm* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.jm* DesignMapLinkVectorBegin(std.iz* self, std.jm* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static std.jn* DesignNodeVectorEnd(std.ja* self, std.jn* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.jn* DesignNodeVectorBegin(std.ja* self, std.jn* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Calls com on every 128-byte record and resets end to begin, keeping the allocation.
	/// </summary>
	internal unsafe static void ClearDesignMapVector(std.ix* self)
	{
		DesignMapAccessor* ptr;
		DesignMapAccessor* ptr2 = (DesignMapAccessor*)(*(int*)((nint)self + 4));
		ptr = (DesignMapAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				com(ptr);
				ptr = (DesignMapAccessor*)((nint)ptr + 128);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	/// <summary>
	/// Calls com on the last _Count records and moves end back by 128 * _Count bytes; for _Count 3
	/// that is 384 bytes.
	/// </summary>
	internal unsafe static void PopDesignMaps(std.ix* self, uint _Count)
	{
		DesignMapAccessor* ptr;
		DesignMapAccessor* ptr2;
		DesignMapAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (DesignMapAccessor*)(num - (int)(_Count * 128u));
		ptr3 = (DesignMapAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				com(ptr);
				ptr = (DesignMapAccessor*)((nint)ptr + 128);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies ID and AutomaticRoot and moves the five strings, using the same offsets
	/// ToDesignMapItems reads.
	/// </summary>
	internal unsafe static DesignMapAccessor* MoveAssignDesignMap(DesignMapAccessor* self, DesignMapAccessor* other)
	{
		*(int*)self = *(int*)other;
		MoveAssignString((std.ak*)((nint)self + 4), (std.ak*)((nint)other + 4));
		MoveAssignString((std.ak*)((nint)self + 28), (std.ak*)((nint)other + 28));
		MoveAssignString((std.ak*)((nint)self + 52), (std.ak*)((nint)other + 52));
		MoveAssignString((std.ak*)((nint)self + 76), (std.ak*)((nint)other + 76));
		*(int*)((nint)self + 100) = *(int*)((nint)other + 100);
		MoveAssignString((std.ak*)((nint)self + 104), (std.ak*)((nint)other + 104));
		return self;
	}

	/// <summary>
	/// Copies the four integers at offsets 0 to 12 and moves the Status string at 16.
	/// </summary>
	internal unsafe static DesignMapLinkAccessor* MoveAssignDesignMapLink(DesignMapLinkAccessor* self, DesignMapLinkAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		*(int*)((nint)self + 12) = *(int*)((nint)other + 12);
		MoveAssignString((std.ak*)((nint)self + 16), (std.ak*)((nint)other + 16));
		return self;
	}

	/// <summary>
	/// Copies the five integers at offsets 0 to 16 and moves the InsertTime string at 20.
	/// </summary>
	internal unsafe static DesignNodeAccessor* MoveAssignDesignNode(DesignNodeAccessor* self, DesignNodeAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		*(int*)((nint)self + 12) = *(int*)((nint)other + 12);
		*(int*)((nint)self + 16) = *(int*)((nint)other + 16);
		MoveAssignString((std.ak*)((nint)self + 20), (std.ak*)((nint)other + 20));
		return self;
	}

	/// <summary>
	/// Unlike most To... methods here, returns an empty array rather than null for an empty table,
	/// so the result can be enumerated without a null check. Records are 40 bytes: FromNodeID,
	/// ToNodeID, TypeID and DesignMapID at 0 to 12, and Status as a string at 16.
	/// </summary>
	internal unsafe static ObbeRix.DesignMapLinkItem[] ToDesignMapLinkItems(DesignMapLinkTable* self)
	{
		ObbeRix.DesignMapLinkItem designMapLinkItem;
		DesignMapLinkAccessor* ptr;
		int num;
		std.ak* value;
		int num2;
		int num3;
		ObbeRix.DesignMapLinkItem[] array;
		char* ptr2;
		std.iz* ptr3;
		DesignMapLinkTable* ptr4 = (DesignMapLinkTable*)((nint)self + 4);
		ptr3 = (std.iz*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 40;
		if (0 >= num3)
		{
			return new ObbeRix.DesignMapLinkItem[0];
		}
		array = new ObbeRix.DesignMapLinkItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (DesignMapLinkAccessor*)(num2 + *(int*)ptr4);
			designMapLinkItem = new ObbeRix.DesignMapLinkItem();
			designMapLinkItem.FromNodeID = *(int*)ptr;
			designMapLinkItem.ToNodeID = *(int*)((nint)ptr + 4);
			designMapLinkItem.TypeID = *(int*)((nint)ptr + 8);
			designMapLinkItem.DesignMapID = *(int*)((nint)ptr + 12);
			value = (std.ak*)((nint)ptr + 16);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			designMapLinkItem.Status = new string(ptr2);
			array.SetValue((object)designMapLinkItem, num);
			num = num + 1;
			num2 = num2 + 40;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Builds the same items as ToDesignMapLinkItems but keys each one "FromNodeID_ToNodeID". The
	/// keys are strings, so they sort as text: "10_3" comes before "2_3". SortedList.Add throws
	/// ArgumentException if two links share both node IDs. An empty table gives an empty list, not
	/// null.
	/// </summary>
	internal unsafe static SortedList ToDesignMapLinkList(DesignMapLinkTable* self)
	{
		ObbeRix.DesignMapLinkItem designMapLinkItem;
		DesignMapLinkAccessor* ptr;
		std.ak* value;
		int num;
		int num2;
		SortedList sortedList = new SortedList();
		char* ptr2;
		int num3;
		std.iz* ptr3;
		DesignMapLinkTable* ptr4 = (DesignMapLinkTable*)((nint)self + 4);
		ptr3 = (std.iz*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 40;
		if (0 >= num3)
		{
			return sortedList;
		}
		num2 = 0;
		num = num3;
		do
		{
			ptr = (DesignMapLinkAccessor*)(num2 + *(int*)ptr4);
			designMapLinkItem = new ObbeRix.DesignMapLinkItem();
			designMapLinkItem.FromNodeID = *(int*)ptr;
			designMapLinkItem.ToNodeID = *(int*)((nint)ptr + 4);
			designMapLinkItem.TypeID = *(int*)((nint)ptr + 8);
			designMapLinkItem.DesignMapID = *(int*)((nint)ptr + 12);
			value = (std.ak*)((nint)ptr + 16);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			designMapLinkItem.Status = new string(ptr2);
			string text = string.Format("{0}_{1}", (object)designMapLinkItem.FromNodeID, (object)designMapLinkItem.ToNodeID);
			sortedList.Add((object)text, (object)designMapLinkItem);
			num2 = num2 + 40;
			num--;
		}
		while ((uint)num > 0u);
		return sortedList;
	}

	/// <summary>
	/// Reads 60-byte records: NodeID, DesignMapID and NodeRevision at 0, 4 and 8, then Status and
	/// InsertTime as strings at 12 and 36. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.DesignMapNodeItem[] ToDesignMapNodeItems(DesignMapNodeTable* self)
	{
		ObbeRix.DesignMapNodeItem designMapNodeItem;
		DesignMapNodeAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		int num2;
		int num3;
		char* ptr2;
		char* ptr3;
		ObbeRix.DesignMapNodeItem[] array;
		std.iy* ptr4;
		DesignMapNodeTable* ptr5 = (DesignMapNodeTable*)((nint)self + 4);
		ptr4 = (std.iy*)ptr5;
		num3 = (*(int*)((nint)ptr4 + 4) - *(int*)ptr4) / 60;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.DesignMapNodeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (DesignMapNodeAccessor*)(num2 + *(int*)ptr5);
			designMapNodeItem = new ObbeRix.DesignMapNodeItem();
			designMapNodeItem.NodeID = *(int*)ptr;
			designMapNodeItem.DesignMapID = *(int*)((nint)ptr + 4);
			designMapNodeItem.NodeRevision = *(int*)((nint)ptr + 8);
			value = (std.ak*)((nint)ptr + 12);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			designMapNodeItem.Status = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 36);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			designMapNodeItem.InsertTime = new string(ptr3);
			array.SetValue((object)designMapNodeItem, num);
			num = num + 1;
			num2 = num2 + 60;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Reads the same records as ToDesignMapNodeItems but keys them by the integer NodeID, so they
	/// sort numerically. A repeated NodeID makes SortedList.Add throw, and an empty table gives an
	/// empty list.
	/// </summary>
	internal unsafe static SortedList ToDesignMapNodeList(DesignMapNodeTable* self)
	{
		ObbeRix.DesignMapNodeItem designMapNodeItem;
		DesignMapNodeAccessor* ptr;
		std.ak* value;
		std.ak* value2;
		int num;
		int num2;
		SortedList sortedList = new SortedList();
		char* ptr2;
		char* ptr3;
		int num3;
		std.iy* ptr4;
		DesignMapNodeTable* ptr5 = (DesignMapNodeTable*)((nint)self + 4);
		ptr4 = (std.iy*)ptr5;
		num3 = (*(int*)((nint)ptr4 + 4) - *(int*)ptr4) / 60;
		if (0 >= num3)
		{
			return sortedList;
		}
		num2 = 0;
		num = num3;
		do
		{
			ptr = (DesignMapNodeAccessor*)(num2 + *(int*)ptr5);
			designMapNodeItem = new ObbeRix.DesignMapNodeItem();
			designMapNodeItem.NodeID = *(int*)ptr;
			designMapNodeItem.DesignMapID = *(int*)((nint)ptr + 4);
			designMapNodeItem.NodeRevision = *(int*)((nint)ptr + 8);
			value = (std.ak*)((nint)ptr + 12);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			designMapNodeItem.Status = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 36);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			designMapNodeItem.InsertTime = new string(ptr3);
			sortedList.Add((object)designMapNodeItem.NodeID, (object)designMapNodeItem);
			num2 = num2 + 60;
			num--;
		}
		while ((uint)num > 0u);
		return sortedList;
	}

	internal unsafe static std.jw* DesignMapNodeVectorEnd(std.iy* self, std.jw* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.jw* DesignMapNodeVectorBegin(std.iy* self, std.jw* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Calls cry on each 60-byte node record and then sets end back to begin; the allocated block
	/// is kept.
	/// </summary>
	internal unsafe static void ClearDesignMapNodeVector(std.iy* self)
	{
		DesignMapNodeAccessor* ptr;
		DesignMapNodeAccessor* ptr2 = (DesignMapNodeAccessor*)(*(int*)((nint)self + 4));
		ptr = (DesignMapNodeAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				cry(ptr);
				ptr = (DesignMapNodeAccessor*)((nint)ptr + 60);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	/// <summary>
	/// Calls cry on the last _Count records and moves end back by 60 bytes per record.
	/// </summary>
	internal unsafe static void PopDesignMapNodes(std.iy* self, uint _Count)
	{
		DesignMapNodeAccessor* ptr;
		DesignMapNodeAccessor* ptr2;
		DesignMapNodeAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (DesignMapNodeAccessor*)(num - (int)(_Count * 60u));
		ptr3 = (DesignMapNodeAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				cry(ptr);
				ptr = (DesignMapNodeAccessor*)((nint)ptr + 60);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the three integers and moves the strings at offsets 12 and 36, matching the layout
	/// ToDesignMapNodeItems reads.
	/// </summary>
	internal unsafe static DesignMapNodeAccessor* MoveAssignDesignMapNode(DesignMapNodeAccessor* self, DesignMapNodeAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		MoveAssignString((std.ak*)((nint)self + 12), (std.ak*)((nint)other + 12));
		MoveAssignString((std.ak*)((nint)self + 36), (std.ak*)((nint)other + 36));
		return self;
	}

	/// <summary>
	/// Reads 44-byte records: ID, TypeID, StatusID, MasterMapID and NextRevision at offsets 0 to
	/// 16, then InsertTime as a string at 20. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.DesignNodeItem[] ToDesignNodeItems(DesignNodeTable* self)
	{
		ObbeRix.DesignNodeItem designNodeItem;
		DesignNodeAccessor* ptr;
		int num;
		std.ak* value;
		int num2;
		int num3;
		ObbeRix.DesignNodeItem[] array;
		char* ptr2;
		std.ja* ptr3;
		DesignNodeTable* ptr4 = (DesignNodeTable*)((nint)self + 4);
		ptr3 = (std.ja*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 44;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.DesignNodeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (DesignNodeAccessor*)(num2 + *(int*)ptr4);
			designNodeItem = new ObbeRix.DesignNodeItem();
			designNodeItem.ID = *(int*)ptr;
			designNodeItem.TypeID = *(int*)((nint)ptr + 4);
			designNodeItem.StatusID = *(int*)((nint)ptr + 8);
			designNodeItem.MasterMapID = *(int*)((nint)ptr + 12);
			designNodeItem.NextRevision = *(int*)((nint)ptr + 16);
			value = (std.ak*)((nint)ptr + 20);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			designNodeItem.InsertTime = new string(ptr2);
			array.SetValue((object)designNodeItem, num);
			num = num + 1;
			num2 = num2 + 44;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Reads 36-byte records: KeywordId at 0, TypeId cast to KeywordActionType from 4,
	/// LegacyObjTypeId at 8, and EventType as a string at 12. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.KeywordActionItem[] ToKeywordActionItems(KeywordActionTable* self)
	{
		ObbeRix.KeywordActionItem keywordActionItem;
		KeywordActionAccessor* ptr;
		int num;
		std.ak* value;
		int num2;
		int num3;
		ObbeRix.KeywordActionItem[] array;
		char* ptr2;
		std.kb* ptr3;
		KeywordActionTable* ptr4 = (KeywordActionTable*)((nint)self + 4);
		ptr3 = (std.kb*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 36;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.KeywordActionItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (KeywordActionAccessor*)(num2 + *(int*)ptr4);
			keywordActionItem = new ObbeRix.KeywordActionItem();
			keywordActionItem.KeywordId = *(int*)ptr;
			keywordActionItem.TypeId = (ObbeRix.KeywordActionType)(*(int*)((nint)ptr + 4));
			keywordActionItem.LegacyObjTypeId = *(int*)((nint)ptr + 8);
			value = (std.ak*)((nint)ptr + 12);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			keywordActionItem.EventType = new string(ptr2);
			array.SetValue((object)keywordActionItem, num);
			num = num + 1;
			num2 = num2 + 36;
		}
		while (num < num3);
		return array;
	}

	internal unsafe static std.kf* KeywordActionVectorEnd(std.kb* self, std.kf* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.kf* KeywordActionVectorBegin(std.kb* self, std.kf* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Move-assigns 36-byte records front to back, like MoveClobRange. ptr3 points at the source
	/// string at offset 12, so ptr3 - 4 is the source integer at offset 8. The integer at 4 is read
	/// through ptr + num.
	/// </summary>
	internal unsafe static KeywordActionAccessor* MoveKeywordActionRange(KeywordActionAccessor* _First, KeywordActionAccessor* _Last, KeywordActionAccessor* _Dest)
	{
		KeywordActionAccessor* ptr = _Dest;
		KeywordActionAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			KeywordActionAccessor* ptr3;
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				*(int*)ptr = *(int*)ptr2;
				*(int*)((nint)ptr + 4) = *(int*)((nint)ptr + num + 4);
				ptr3 = (KeywordActionAccessor*)((nint)ptr2 + 12);
				*(int*)((nint)ptr + 8) = *(int*)((nint)ptr3 - 4);
				MoveAssignString((std.ak*)((nint)ptr + 12), (std.ak*)ptr3);
				ptr = (KeywordActionAccessor*)((nint)ptr + 36);
				ptr2 = (KeywordActionAccessor*)((nint)ptr2 + 36);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// Reads 80-byte records: ID, TypeID, then the Reference, DocumentGuid and LinkStatus strings
	/// at 8, 32 and 56. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.LegacyObjectItem[] ToLegacyObjectItems(LegacyObjectTable* self)
	{
		ObbeRix.LegacyObjectItem legacyObjectItem;
		LegacyObjectAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		std.ak* value3;
		char* ptr2;
		char* ptr3;
		char* ptr4;
		int num2;
		int num3;
		ObbeRix.LegacyObjectItem[] array;
		std.kl* ptr5;
		LegacyObjectTable* ptr6 = (LegacyObjectTable*)((nint)self + 4);
		ptr5 = (std.kl*)ptr6;
		num3 = (*(int*)((nint)ptr5 + 4) - *(int*)ptr5) / 80;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.LegacyObjectItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (LegacyObjectAccessor*)(num2 + *(int*)ptr6);
			legacyObjectItem = new ObbeRix.LegacyObjectItem();
			legacyObjectItem.ID = *(int*)ptr;
			legacyObjectItem.TypeID = *(int*)((nint)ptr + 4);
			value = (std.ak*)((nint)ptr + 8);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			legacyObjectItem.Reference = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 32);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			legacyObjectItem.DocumentGuid = new string(ptr3);
			value3 = (std.ak*)((nint)ptr + 56);
			if (8u <= (uint)(*(int*)((nint)value3 + 20)))
			{
				ptr4 = (char*)(*(int*)value3);
			}
			else
			{
				ptr4 = (char*)value3;
			}
			legacyObjectItem.LinkStatus = new string(ptr4);
			// Only records whose stored Reference is empty get a value from cwl, looked up by the
			// record's ID.
			if (0 == legacyObjectItem.Reference.Length)
			{
				legacyObjectItem.Reference = cwl(self, *(int*)ptr);
			}
			array.SetValue((object)legacyObjectItem, num);
			num = num + 1;
			num2 = num2 + 80;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Calls cwb on each 80-byte record, frees the block and zeroes the three words.
	/// ClearLegacyObjectVector and PopLegacyObjects below use the same helper and stride.
	/// </summary>
	internal unsafe static void TidyLegacyObjectVector(std.kl* self)
	{
		LegacyObjectAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			LegacyObjectAccessor* ptr2 = (LegacyObjectAccessor*)(*(int*)((nint)self + 4));
			ptr = (LegacyObjectAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					cwb(ptr);
					ptr = (LegacyObjectAccessor*)((nint)ptr + 80);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 80), 80u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.ko* LegacyObjectVectorEnd(std.kl* self, std.ko* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.ko* LegacyObjectVectorBegin(std.kl* self, std.ko* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void ClearLegacyObjectVector(std.kl* self)
	{
		LegacyObjectAccessor* ptr;
		LegacyObjectAccessor* ptr2 = (LegacyObjectAccessor*)(*(int*)((nint)self + 4));
		ptr = (LegacyObjectAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				cwb(ptr);
				ptr = (LegacyObjectAccessor*)((nint)ptr + 80);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	internal unsafe static void PopLegacyObjects(std.kl* self, uint _Count)
	{
		LegacyObjectAccessor* ptr;
		LegacyObjectAccessor* ptr2;
		LegacyObjectAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (LegacyObjectAccessor*)(num - (int)(_Count * 80u));
		ptr3 = (LegacyObjectAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				cwb(ptr);
				ptr = (LegacyObjectAccessor*)((nint)ptr + 80);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies ID and TypeID and moves the three strings at offsets 8, 32 and 56.
	/// </summary>
	internal unsafe static LegacyObjectAccessor* MoveAssignLegacyObject(LegacyObjectAccessor* self, LegacyObjectAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		MoveAssignString((std.ak*)((nint)self + 8), (std.ak*)((nint)other + 8));
		MoveAssignString((std.ak*)((nint)self + 32), (std.ak*)((nint)other + 32));
		MoveAssignString((std.ak*)((nint)self + 56), (std.ak*)((nint)other + 56));
		return self;
	}

	internal static int LegacyObjectTypeCode()
	{
		return 1013;
	}

	internal unsafe static std.kw* LegacyObjectTypeVectorEnd(std.fp* self, std.kw* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.kw* LegacyObjectTypeVectorBegin(std.fp* self, std.kw* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Calls cms on each 104-byte record and keeps the storage, resetting only the end word.
	/// </summary>
	internal unsafe static void ClearLegacyObjectTypeVector(std.fp* self)
	{
		LegacyObjectTypeAccessor* ptr;
		LegacyObjectTypeAccessor* ptr2 = (LegacyObjectTypeAccessor*)(*(int*)((nint)self + 4));
		ptr = (LegacyObjectTypeAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				cms(ptr);
				ptr = (LegacyObjectTypeAccessor*)((nint)ptr + 104);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	/// <summary>
	/// Moves end back by 104 * _Count bytes after calling cms on each removed record.
	/// </summary>
	internal unsafe static void PopLegacyObjectTypes(std.fp* self, uint _Count)
	{
		LegacyObjectTypeAccessor* ptr;
		LegacyObjectTypeAccessor* ptr2;
		LegacyObjectTypeAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (LegacyObjectTypeAccessor*)(num - (int)(_Count * 104u));
		ptr3 = (LegacyObjectTypeAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				cms(ptr);
				ptr = (LegacyObjectTypeAccessor*)((nint)ptr + 104);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the integers at offsets 0 and 100 and moves the four strings at 4, 28, 52 and 76.
	/// </summary>
	internal unsafe static LegacyObjectTypeAccessor* MoveAssignLegacyObjectType(LegacyObjectTypeAccessor* self, LegacyObjectTypeAccessor* other)
	{
		*(int*)self = *(int*)other;
		MoveAssignString((std.ak*)((nint)self + 4), (std.ak*)((nint)other + 4));
		MoveAssignString((std.ak*)((nint)self + 28), (std.ak*)((nint)other + 28));
		MoveAssignString((std.ak*)((nint)self + 52), (std.ak*)((nint)other + 52));
		MoveAssignString((std.ak*)((nint)self + 76), (std.ak*)((nint)other + 76));
		*(int*)((nint)self + 100) = *(int*)((nint)other + 100);
		return self;
	}

	/// <summary>
	/// Reads 56-byte records: LegacyObjectID and RowNum at 0 and 4, then Value and Type as strings
	/// at 8 and 32. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.LegacyObjectSetupItem[] ToLegacyObjectSetupItems(LegacyObjectTypeSetupTable* self)
	{
		ObbeRix.LegacyObjectSetupItem legacyObjectSetupItem;
		LegacyObjectSetupAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		char* ptr2;
		char* ptr3;
		int num2;
		int num3;
		ObbeRix.LegacyObjectSetupItem[] array;
		std.fo* ptr4;
		LegacyObjectTypeSetupTable* ptr5 = (LegacyObjectTypeSetupTable*)((nint)self + 4);
		ptr4 = (std.fo*)ptr5;
		num3 = (*(int*)((nint)ptr4 + 4) - *(int*)ptr4) / 56;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.LegacyObjectSetupItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (LegacyObjectSetupAccessor*)(num2 + *(int*)ptr5);
			legacyObjectSetupItem = new ObbeRix.LegacyObjectSetupItem();
			legacyObjectSetupItem.LegacyObjectID = *(int*)ptr;
			legacyObjectSetupItem.RowNum = *(int*)((nint)ptr + 4);
			value = (std.ak*)((nint)ptr + 8);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			legacyObjectSetupItem.Value = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 32);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			legacyObjectSetupItem.Type = new string(ptr3);
			array.SetValue((object)legacyObjectSetupItem, num);
			num = num + 1;
			num2 = num2 + 56;
		}
		while (num < num3);
		return array;
	}

	internal static int LegacyObjectSetupCode()
	{
		return 60;
	}

	/// <summary>
	/// Acts only when _Newcap is at least the current size at offset 16 and differs from the value
	/// at offset 20. When bov returns true, the saved size is written back and a zero terminator
	/// stored at that index, in whichever buffer the value at offset 20 now selects.
	/// </summary>
	internal unsafe static void SetStringCapacity(std.ak* self, uint _Newcap)
	{
		char* ptr;
		uint num;
		uint num2 = (uint)(*(int*)((nint)self + 16));
		if (num2 <= _Newcap && *(int*)((nint)self + 20) != (int)_Newcap)
		{
			num = num2;
			if (bov(self, _Newcap, true))
			{
				*(int*)((nint)self + 16) = (int)num;
				if (8u <= (uint)(*(int*)((nint)self + 20)))
				{
					ptr = (char*)(*(int*)self);
				}
				else
				{
					ptr = (char*)self;
				}
				*(short*)((int)(num * 2u) + (nint)ptr) = 0;
			}
		}
	}

	internal unsafe static std.lc* LegacyObjectSetupVectorEnd(std.fo* self, std.lc* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.lc* LegacyObjectSetupVectorBegin(std.fo* self, std.lc* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Calls cmr on each 56-byte record, then sets end equal to begin.
	/// </summary>
	internal unsafe static void ClearLegacyObjectSetupVector(std.fo* self)
	{
		LegacyObjectSetupAccessor* ptr;
		LegacyObjectSetupAccessor* ptr2 = (LegacyObjectSetupAccessor*)(*(int*)((nint)self + 4));
		ptr = (LegacyObjectSetupAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				cmr(ptr);
				ptr = (LegacyObjectSetupAccessor*)((nint)ptr + 56);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	/// <summary>
	/// Calls cmr on the last _Count 56-byte records and moves end back over them.
	/// </summary>
	internal unsafe static void PopLegacyObjectSetups(std.fo* self, uint _Count)
	{
		LegacyObjectSetupAccessor* ptr;
		LegacyObjectSetupAccessor* ptr2;
		LegacyObjectSetupAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (LegacyObjectSetupAccessor*)(num - (int)(_Count * 56u));
		ptr3 = (LegacyObjectSetupAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				cmr(ptr);
				ptr = (LegacyObjectSetupAccessor*)((nint)ptr + 56);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the two integers and moves the Value and Type strings at offsets 8 and 32.
	/// </summary>
	internal unsafe static LegacyObjectSetupAccessor* MoveAssignLegacyObjectSetup(LegacyObjectSetupAccessor* self, LegacyObjectSetupAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		MoveAssignString((std.ak*)((nint)self + 8), (std.ak*)((nint)other + 8));
		MoveAssignString((std.ak*)((nint)self + 32), (std.ak*)((nint)other + 32));
		return self;
	}

	internal unsafe static std.lf* VectorEndC(std.bv* self, std.lf* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.lf* VectorBeginC(std.bv* self, std.lf* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Copies the seven integers at offsets 0 to 24 and the one at 52, and moves the string at 28.
	/// </summary>
	internal unsafe static LinkHistoryAccessor* MoveAssignLinkHistory(LinkHistoryAccessor* self, LinkHistoryAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		*(int*)((nint)self + 12) = *(int*)((nint)other + 12);
		*(int*)((nint)self + 16) = *(int*)((nint)other + 16);
		*(int*)((nint)self + 20) = *(int*)((nint)other + 20);
		*(int*)((nint)self + 24) = *(int*)((nint)other + 24);
		MoveAssignString((std.ak*)((nint)self + 28), (std.ak*)((nint)other + 28));
		*(int*)((nint)self + 52) = *(int*)((nint)other + 52);
		return self;
	}

	/// <summary>
	/// Reads 40-byte records: ID at 0, Name as a string at 4, and IsCritical, TransferParams and
	/// Direction at 28, 32 and 36. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.LinkTypeItem[] ToLinkTypeItems(LinkTypeTable* self)
	{
		ObbeRix.LinkTypeItem linkTypeItem;
		LinkTypeAccessor* ptr;
		int num;
		std.ak* value;
		int num2;
		int num3;
		ObbeRix.LinkTypeItem[] array;
		char* ptr2;
		std.fq* ptr3;
		LinkTypeTable* ptr4 = (LinkTypeTable*)((nint)self + 4);
		ptr3 = (std.fq*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 40;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.LinkTypeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (LinkTypeAccessor*)(num2 + *(int*)ptr4);
			linkTypeItem = new ObbeRix.LinkTypeItem();
			linkTypeItem.ID = *(int*)ptr;
			value = (std.ak*)((nint)ptr + 4);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			linkTypeItem.Name = new string(ptr2);
			linkTypeItem.IsCritical = *(int*)((nint)ptr + 28);
			linkTypeItem.TransferParams = *(int*)((nint)ptr + 32);
			linkTypeItem.Direction = *(int*)((nint)ptr + 36);
			array.SetValue((object)linkTypeItem, num);
			num = num + 1;
			num2 = num2 + 40;
		}
		while (num < num3);
		return array;
	}

	internal static int LinkTypeCode()
	{
		return 1010;
	}

	internal unsafe static std.ln* LinkTypeVectorEnd(std.fq* self, std.ln* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.ln* LinkTypeVectorBegin(std.fq* self, std.ln* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Copies ID and the three integers at offsets 28 to 36, and moves Name at offset 4.
	/// </summary>
	internal unsafe static LinkTypeAccessor* MoveAssignLinkType(LinkTypeAccessor* self, LinkTypeAccessor* other)
	{
		*(int*)self = *(int*)other;
		MoveAssignString((std.ak*)((nint)self + 4), (std.ak*)((nint)other + 4));
		*(int*)((nint)self + 28) = *(int*)((nint)other + 28);
		*(int*)((nint)self + 32) = *(int*)((nint)other + 32);
		*(int*)((nint)self + 36) = *(int*)((nint)other + 36);
		return self;
	}

	/// <summary>
	/// Reads 32-byte records, so the span &gt;&gt; 5 is the count. ID and LinkTypeID are at offsets
	/// 0 and 4, and Value is a string at 8. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.LinkTypeAttributeItem[] ToLinkTypeAttributeItems(LinkTypeAttributeTable* self)
	{
		ObbeRix.LinkTypeAttributeItem linkTypeAttributeItem;
		int num;
		std.ak* value;
		LinkTypeAttributeAccessor* ptr;
		int num2;
		int num3;
		char* ptr2;
		ObbeRix.LinkTypeAttributeItem[] array;
		std.lj* ptr3;
		LinkTypeAttributeTable* ptr4 = (LinkTypeAttributeTable*)((nint)self + 4);
		ptr3 = (std.lj*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) >> 5;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.LinkTypeAttributeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (LinkTypeAttributeAccessor*)(num2 + *(int*)ptr4);
			linkTypeAttributeItem = new ObbeRix.LinkTypeAttributeItem();
			linkTypeAttributeItem.ID = *(int*)ptr;
			linkTypeAttributeItem.LinkTypeID = *(int*)((nint)ptr + 4);
			value = (std.ak*)((nint)ptr + 8);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			linkTypeAttributeItem.Value = new string(ptr2);
			array.SetValue((object)linkTypeAttributeItem, num);
			num = num + 1;
			num2 = num2 + 32;
		}
		while (num < num3);
		return array;
	}

	internal unsafe static std.lq* LinkTypeAttributeVectorEnd(std.lj* self, std.lq* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.lq* LinkTypeAttributeVectorBegin(std.lj* self, std.lq* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Move-assigns 32-byte records front to back, as MoveClobRange does. The integer at offset 4
	/// is read through ptr + num, which addresses the same source record as ptr2.
	/// </summary>
	internal unsafe static LinkTypeAttributeAccessor* MoveLinkTypeAttributeRange(LinkTypeAttributeAccessor* _First, LinkTypeAttributeAccessor* _Last, LinkTypeAttributeAccessor* _Dest)
	{
		LinkTypeAttributeAccessor* ptr = _Dest;
		LinkTypeAttributeAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				*(int*)ptr = *(int*)ptr2;
				*(int*)((nint)ptr + 4) = *(int*)((nint)ptr + num + 4);
				MoveAssignString((std.ak*)((nint)ptr + 8), (std.ak*)((nint)ptr2 + 8));
				ptr = (LinkTypeAttributeAccessor*)((nint)ptr + 32);
				ptr2 = (LinkTypeAttributeAccessor*)((nint)ptr2 + 32);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// Calls dfy with 0 on each 48-byte record before freeing the block and zeroing the three
	/// words.
	/// </summary>
	internal unsafe static void TidyNamingSchemeVector(std.lt* self)
	{
		NamingSchemeAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			NamingSchemeAccessor* ptr2 = (NamingSchemeAccessor*)(*(int*)((nint)self + 4));
			ptr = (NamingSchemeAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					dfy(ptr, 0u);
					ptr = (NamingSchemeAccessor*)((nint)ptr + 48);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 48), 48u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.lw* NamingSchemeVectorEnd(std.lt* self, std.lw* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.lw* NamingSchemeVectorBegin(std.lt* self, std.lw* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Calls dfy with 0 on every record and resets end to begin, keeping the block.
	/// </summary>
	internal unsafe static void ClearNamingSchemeVector(std.lt* self)
	{
		NamingSchemeAccessor* ptr;
		NamingSchemeAccessor* ptr2 = (NamingSchemeAccessor*)(*(int*)((nint)self + 4));
		ptr = (NamingSchemeAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				dfy(ptr, 0u);
				ptr = (NamingSchemeAccessor*)((nint)ptr + 48);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	/// <summary>
	/// Calls dfy with 0 on the last _Count records and moves end back by 48 bytes per record.
	/// </summary>
	internal unsafe static void PopNamingSchemes(std.lt* self, uint _Count)
	{
		NamingSchemeAccessor* ptr;
		NamingSchemeAccessor* ptr2;
		NamingSchemeAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (NamingSchemeAccessor*)(num - (int)(_Count * 48u));
		ptr3 = (NamingSchemeAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				dfy(ptr, 0u);
				ptr = (NamingSchemeAccessor*)((nint)ptr + 48);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Each 48-byte record holds two strings, at offsets 0 and 24. The first is moved from ptr2 and
	/// the second through ptr + num, which addresses the same source record, front to back.
	/// </summary>
	internal unsafe static NamingSchemeAccessor* MoveNamingSchemeRange(NamingSchemeAccessor* _First, NamingSchemeAccessor* _Last, NamingSchemeAccessor* _Dest)
	{
		NamingSchemeAccessor* ptr = _Dest;
		NamingSchemeAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				MoveAssignString((std.ak*)ptr, (std.ak*)ptr2);
				MoveAssignString((std.ak*)((nint)ptr + 24), (std.ak*)((nint)ptr + num + 24));
				ptr = (NamingSchemeAccessor*)((nint)ptr + 48);
				ptr2 = (NamingSchemeAccessor*)((nint)ptr2 + 48);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// Reads 84-byte records: ID and NodeTypeID at 0 and 4, Name, Value and Unit as strings at 8,
	/// 32 and 56, and Flags at 80. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.NodeDefaultParamItem[] ToNodeDefaultParamItems(NodeDefaultParamTable* self)
	{
		ObbeRix.NodeDefaultParamItem nodeDefaultParamItem;
		NodeDefaultParamAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		std.ak* value3;
		int num2;
		int num3;
		char* ptr2;
		char* ptr3;
		char* ptr4;
		ObbeRix.NodeDefaultParamItem[] array;
		std.ma* ptr6;
		NodeDefaultParamTable* ptr7 = (NodeDefaultParamTable*)((nint)self + 4);
		ptr6 = (std.ma*)ptr7;
		num3 = (*(int*)((nint)ptr6 + 4) - *(int*)ptr6) / 84;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.NodeDefaultParamItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (NodeDefaultParamAccessor*)(num2 + *(int*)ptr7);
			nodeDefaultParamItem = new ObbeRix.NodeDefaultParamItem();
			nodeDefaultParamItem.ID = *(int*)ptr;
			nodeDefaultParamItem.NodeTypeID = *(int*)((nint)ptr + 4);
			value = (std.ak*)((nint)ptr + 8);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			nodeDefaultParamItem.Name = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 32);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			nodeDefaultParamItem.Value = new string(ptr3);
			value3 = (std.ak*)((nint)ptr + 56);
			if (8u <= (uint)(*(int*)((nint)value3 + 20)))
			{
				ptr4 = (char*)(*(int*)value3);
			}
			else
			{
				ptr4 = (char*)value3;
			}
			nodeDefaultParamItem.Unit = new string(ptr4);
			nodeDefaultParamItem.Flags = *(int*)((nint)ptr + 80);
			array.SetValue((object)nodeDefaultParamItem, num);
			num = num + 1;
			num2 = num2 + 84;
		}
		while (num < num3);
		return array;
	}

	/// <summary>
	/// Calls dgi on each 84-byte record, frees the block and zeroes the three words. The Clear and
	/// Pop methods that follow use the same helper.
	/// </summary>
	internal unsafe static void TidyNodeDefaultParamVector(std.ma* self)
	{
		NodeDefaultParamAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			NodeDefaultParamAccessor* ptr2 = (NodeDefaultParamAccessor*)(*(int*)((nint)self + 4));
			ptr = (NodeDefaultParamAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					dgi(ptr);
					ptr = (NodeDefaultParamAccessor*)((nint)ptr + 84);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 84), 84u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.md* NodeDefaultParamVectorEnd(std.ma* self, std.md* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.md* NodeDefaultParamVectorBegin(std.ma* self, std.md* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void ClearNodeDefaultParamVector(std.ma* self)
	{
		NodeDefaultParamAccessor* ptr;
		NodeDefaultParamAccessor* ptr2 = (NodeDefaultParamAccessor*)(*(int*)((nint)self + 4));
		ptr = (NodeDefaultParamAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				dgi(ptr);
				ptr = (NodeDefaultParamAccessor*)((nint)ptr + 84);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	internal unsafe static void PopNodeDefaultParams(std.ma* self, uint _Count)
	{
		NodeDefaultParamAccessor* ptr;
		NodeDefaultParamAccessor* ptr2;
		NodeDefaultParamAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (NodeDefaultParamAccessor*)(num - (int)(_Count * 84u));
		ptr3 = (NodeDefaultParamAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				dgi(ptr);
				ptr = (NodeDefaultParamAccessor*)((nint)ptr + 84);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the integers at offsets 0, 4 and 80 and moves the three strings between them.
	/// </summary>
	internal unsafe static NodeDefaultParamAccessor* MoveAssignNodeDefaultParam(NodeDefaultParamAccessor* self, NodeDefaultParamAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		MoveAssignString((std.ak*)((nint)self + 8), (std.ak*)((nint)other + 8));
		MoveAssignString((std.ak*)((nint)self + 32), (std.ak*)((nint)other + 32));
		MoveAssignString((std.ak*)((nint)self + 56), (std.ak*)((nint)other + 56));
		*(int*)((nint)self + 80) = *(int*)((nint)other + 80);
		return self;
	}

	/// <summary>
	/// Reads 28-byte records: ID at 0 and Name as a string at 4. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.NodeParameterItem[] ToNodeParameterItems(NodeParameterTable* self)
	{
		int num;
		std.ak* value;
		ObbeRix.NodeParameterItem nodeParameterItem;
		int num2;
		int num3;
		char* ptr;
		NodeParameterAccessor* ptr2;
		ObbeRix.NodeParameterItem[] array;
		std.mi* ptr3;
		NodeParameterTable* ptr4 = (NodeParameterTable*)((nint)self + 4);
		ptr3 = (std.mi*)ptr4;
		num3 = (*(int*)((nint)ptr3 + 4) - *(int*)ptr3) / 28;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.NodeParameterItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr2 = (NodeParameterAccessor*)(num2 + *(int*)ptr4);
			nodeParameterItem = new ObbeRix.NodeParameterItem();
			nodeParameterItem.ID = *(int*)ptr2;
			value = (std.ak*)((nint)ptr2 + 4);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr = (char*)(*(int*)value);
			}
			else
			{
				ptr = (char*)value;
			}
			nodeParameterItem.Name = new string(ptr);
			array.SetValue((object)nodeParameterItem, num);
			num = num + 1;
			num2 = num2 + 28;
		}
		while (num < num3);
		return array;
	}

	internal unsafe static std.mm* NodeParameterVectorEnd(std.mi* self, std.mm* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.mm* NodeParameterVectorBegin(std.mi* self, std.mm* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Copies ID from ptr2 and moves the Name string through ptr + num; both address the same
	/// source record, 28 bytes at a time.
	/// </summary>
	internal unsafe static NodeParameterAccessor* MoveNodeParameterRange(NodeParameterAccessor* _First, NodeParameterAccessor* _Last, NodeParameterAccessor* _Dest)
	{
		NodeParameterAccessor* ptr = _Dest;
		NodeParameterAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				*(int*)ptr = *(int*)ptr2;
				MoveAssignString((std.ak*)((nint)ptr + 4), (std.ak*)((nint)ptr + num + 4));
				ptr = (NodeParameterAccessor*)((nint)ptr + 28);
				ptr2 = (NodeParameterAccessor*)((nint)ptr2 + 28);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// Calls djp on each 92-byte record before freeing and zeroing. TidyNodeRevisionParamVector
	/// below does the same with dmm and 112-byte records.
	/// </summary>
	internal unsafe static void TidyNodeRevisionVector(std.ms* self)
	{
		NodeRevisionAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			NodeRevisionAccessor* ptr2 = (NodeRevisionAccessor*)(*(int*)((nint)self + 4));
			ptr = (NodeRevisionAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					djp(ptr);
					ptr = (NodeRevisionAccessor*)((nint)ptr + 92);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 92), 92u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static void TidyNodeRevisionParamVector(std.mt* self)
	{
		NodeRevisionParamAccessor* ptr;
		uint num = (uint)(*(int*)self);
		if (num != 0u)
		{
			NodeRevisionParamAccessor* ptr2 = (NodeRevisionParamAccessor*)(*(int*)((nint)self + 4));
			ptr = (NodeRevisionParamAccessor*)num;
			if ((nint)ptr != (nint)ptr2)
			{
				do
				{
					dmm(ptr);
					ptr = (NodeRevisionParamAccessor*)((nint)ptr + 112);
				}
				while ((nint)ptr != (nint)ptr2);
			}
			num = (uint)(*(int*)self);
			DeallocateElements((void*)num, (uint)((*(int*)((nint)self + 8) - (int)num) / 112), 112u);
			*(int*)self = 0;
			*(int*)((nint)self + 4) = 0;
			*(int*)((nint)self + 8) = 0;
		}
	}

	internal unsafe static std.my* NodeRevisionVectorEnd(std.ms* self, std.my* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.my* NodeRevisionVectorBegin(std.ms* self, std.my* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void ClearNodeRevisionVector(std.ms* self)
	{
		NodeRevisionAccessor* ptr;
		NodeRevisionAccessor* ptr2 = (NodeRevisionAccessor*)(*(int*)((nint)self + 4));
		ptr = (NodeRevisionAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				djp(ptr);
				ptr = (NodeRevisionAccessor*)((nint)ptr + 92);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	internal unsafe static void PopNodeRevisions(std.ms* self, uint _Count)
	{
		NodeRevisionAccessor* ptr;
		NodeRevisionAccessor* ptr2;
		NodeRevisionAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (NodeRevisionAccessor*)(num - (int)(_Count * 92u));
		ptr3 = (NodeRevisionAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				djp(ptr);
				ptr = (NodeRevisionAccessor*)((nint)ptr + 92);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the integers at offsets 0, 4, 8, 60 and 88 and moves the strings at 12, 36 and 64.
	/// </summary>
	internal unsafe static NodeRevisionAccessor* MoveAssignNodeRevision(NodeRevisionAccessor* self, NodeRevisionAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		MoveAssignString((std.ak*)((nint)self + 12), (std.ak*)((nint)other + 12));
		MoveAssignString((std.ak*)((nint)self + 36), (std.ak*)((nint)other + 36));
		*(int*)((nint)self + 60) = *(int*)((nint)other + 60);
		MoveAssignString((std.ak*)((nint)self + 64), (std.ak*)((nint)other + 64));
		*(int*)((nint)self + 88) = *(int*)((nint)other + 88);
		return self;
	}

	internal unsafe static std.ni* NodeRevisionParamVectorEnd(std.mt* self, std.ni* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.ni* NodeRevisionParamVectorBegin(std.mt* self, std.ni* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void ClearNodeRevisionParamVector(std.mt* self)
	{
		NodeRevisionParamAccessor* ptr;
		NodeRevisionParamAccessor* ptr2 = (NodeRevisionParamAccessor*)(*(int*)((nint)self + 4));
		ptr = (NodeRevisionParamAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				dmm(ptr);
				ptr = (NodeRevisionParamAccessor*)((nint)ptr + 112);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	internal unsafe static void PopNodeRevisionParams(std.mt* self, uint _Count)
	{
		NodeRevisionParamAccessor* ptr;
		NodeRevisionParamAccessor* ptr2;
		NodeRevisionParamAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (NodeRevisionParamAccessor*)(num - (int)(_Count * 112u));
		ptr3 = (NodeRevisionParamAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				dmm(ptr);
				ptr = (NodeRevisionParamAccessor*)((nint)ptr + 112);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the four integers at offsets 0 to 12 and moves the strings at 16, 40, 64 and 88.
	/// </summary>
	internal unsafe static NodeRevisionParamAccessor* MoveAssignNodeRevisionParam(NodeRevisionParamAccessor* self, NodeRevisionParamAccessor* other)
	{
		*(int*)self = *(int*)other;
		*(int*)((nint)self + 4) = *(int*)((nint)other + 4);
		*(int*)((nint)self + 8) = *(int*)((nint)other + 8);
		*(int*)((nint)self + 12) = *(int*)((nint)other + 12);
		MoveAssignString((std.ak*)((nint)self + 16), (std.ak*)((nint)other + 16));
		MoveAssignString((std.ak*)((nint)self + 40), (std.ak*)((nint)other + 40));
		MoveAssignString((std.ak*)((nint)self + 64), (std.ak*)((nint)other + 64));
		MoveAssignString((std.ak*)((nint)self + 88), (std.ak*)((nint)other + 88));
		return self;
	}

	/// <summary>
	/// Reads 52-byte records: ID at 0, then Name and PictureName as strings at 4 and 28. An empty
	/// table returns null.
	/// </summary>
	internal unsafe static ObbeRix.NodeStatusItem[] ToNodeStatusItems(NodeStatusItemTable* self)
	{
		ObbeRix.NodeStatusItem nodeStatusItem;
		int num;
		std.ak* value;
		std.ak* value2;
		NodeStatusAccessor* ptr;
		int num2;
		int num3;
		char* ptr2;
		char* ptr3;
		ObbeRix.NodeStatusItem[] array;
		std.fs* ptr4;
		NodeStatusItemTable* ptr5 = (NodeStatusItemTable*)((nint)self + 4);
		ptr4 = (std.fs*)ptr5;
		num3 = (*(int*)((nint)ptr4 + 4) - *(int*)ptr4) / 52;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.NodeStatusItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (NodeStatusAccessor*)(num2 + *(int*)ptr5);
			nodeStatusItem = new ObbeRix.NodeStatusItem();
			nodeStatusItem.ID = *(int*)ptr;
			value = (std.ak*)((nint)ptr + 4);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			nodeStatusItem.Name = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 28);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			nodeStatusItem.PictureName = new string(ptr3);
			array.SetValue((object)nodeStatusItem, num);
			num = num + 1;
			num2 = num2 + 52;
		}
		while (num < num3);
		return array;
	}

	internal static int NodeStatusCode()
	{
		return 7;
	}

	internal unsafe static std.nl* NodeStatusVectorEnd(std.fs* self, std.nl* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.nl* NodeStatusVectorBegin(std.fs* self, std.nl* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void ClearNodeStatusVector(std.fs* self)
	{
		NodeStatusAccessor* ptr;
		NodeStatusAccessor* ptr2 = (NodeStatusAccessor*)(*(int*)((nint)self + 4));
		ptr = (NodeStatusAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				cmv(ptr);
				ptr = (NodeStatusAccessor*)((nint)ptr + 52);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	internal unsafe static void PopNodeStatuses(std.fs* self, uint _Count)
	{
		NodeStatusAccessor* ptr;
		NodeStatusAccessor* ptr2;
		NodeStatusAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (NodeStatusAccessor*)(num - (int)(_Count * 52u));
		ptr3 = (NodeStatusAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				cmv(ptr);
				ptr = (NodeStatusAccessor*)((nint)ptr + 52);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// The first string is reached through ptr + num and the second through ptr2. Both expressions
	/// address the same source record, advancing 52 bytes each step.
	/// </summary>
	internal unsafe static NodeStatusAccessor* MoveNodeStatusRange(NodeStatusAccessor* _First, NodeStatusAccessor* _Last, NodeStatusAccessor* _Dest)
	{
		NodeStatusAccessor* ptr = _Dest;
		NodeStatusAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				*(int*)ptr = *(int*)ptr2;
				MoveAssignString((std.ak*)((nint)ptr + 4), (std.ak*)((nint)ptr + num + 4));
				MoveAssignString((std.ak*)((nint)ptr + 28), (std.ak*)((nint)ptr2 + 28));
				ptr = (NodeStatusAccessor*)((nint)ptr + 52);
				ptr2 = (NodeStatusAccessor*)((nint)ptr2 + 52);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// Reads 84-byte records. ID is at 0 and Name is a string at 4; Shape and Feature are integers
	/// at 28 and 32; PictureName and AllowedStatus are strings at 36 and 60. The fields are filled
	/// out of offset order. An empty table returns null.
	/// </summary>
	internal unsafe static ObbeRix.NodeTypeItem[] ToNodeTypeItems(NodeTypeTable* self)
	{
		ObbeRix.NodeTypeItem nodeTypeItem;
		NodeTypeAccessor* ptr;
		int num;
		std.ak* value;
		std.ak* value2;
		std.ak* value3;
		int num2;
		int num3;
		char* ptr2;
		char* ptr3;
		char* ptr4;
		ObbeRix.NodeTypeItem[] array;
		std.fr* ptr5;
		NodeTypeTable* ptr6 = (NodeTypeTable*)((nint)self + 4);
		ptr5 = (std.fr*)ptr6;
		num3 = (*(int*)((nint)ptr5 + 4) - *(int*)ptr5) / 84;
		if (0 >= num3)
		{
			return null;
		}
		array = new ObbeRix.NodeTypeItem[num3];
		num = 0;
		num2 = 0;
		do
		{
			ptr = (NodeTypeAccessor*)(num2 + *(int*)ptr6);
			nodeTypeItem = new ObbeRix.NodeTypeItem();
			nodeTypeItem.ID = *(int*)ptr;
			value = (std.ak*)((nint)ptr + 4);
			if (8u <= (uint)(*(int*)((nint)value + 20)))
			{
				ptr2 = (char*)(*(int*)value);
			}
			else
			{
				ptr2 = (char*)value;
			}
			nodeTypeItem.Name = new string(ptr2);
			value2 = (std.ak*)((nint)ptr + 36);
			if (8u <= (uint)(*(int*)((nint)value2 + 20)))
			{
				ptr3 = (char*)(*(int*)value2);
			}
			else
			{
				ptr3 = (char*)value2;
			}
			nodeTypeItem.PictureName = new string(ptr3);
			value3 = (std.ak*)((nint)ptr + 60);
			if (8u <= (uint)(*(int*)((nint)value3 + 20)))
			{
				ptr4 = (char*)(*(int*)value3);
			}
			else
			{
				ptr4 = (char*)value3;
			}
			nodeTypeItem.AllowedStatus = new string(ptr4);
			nodeTypeItem.Shape = *(int*)((nint)ptr + 28);
			nodeTypeItem.Feature = *(int*)((nint)ptr + 32);
			array.SetValue((object)nodeTypeItem, num);
			num = num + 1;
			num2 = num2 + 84;
		}
		while (num < num3);
		return array;
	}

	internal static int NodeTypeCode()
	{
		return 1012;
	}

	internal unsafe static std.no* NodeTypeVectorEnd(std.fr* self, std.no* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.no* NodeTypeVectorBegin(std.fr* self, std.no* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	internal unsafe static void ClearNodeTypeVector(std.fr* self)
	{
		NodeTypeAccessor* ptr;
		NodeTypeAccessor* ptr2 = (NodeTypeAccessor*)(*(int*)((nint)self + 4));
		ptr = (NodeTypeAccessor*)(*(int*)self);
		if ((nint)ptr != (nint)ptr2)
		{
			do
			{
				cmu(ptr);
				ptr = (NodeTypeAccessor*)((nint)ptr + 84);
			}
			while ((nint)ptr != (nint)ptr2);
		}
		*(int*)((nint)self + 4) = *(int*)self;
	}

	internal unsafe static void PopNodeTypes(std.fr* self, uint _Count)
	{
		NodeTypeAccessor* ptr;
		NodeTypeAccessor* ptr2;
		NodeTypeAccessor* ptr3;
		int num = *(int*)((nint)self + 4);
		ptr2 = (NodeTypeAccessor*)(num - (int)(_Count * 84u));
		ptr3 = (NodeTypeAccessor*)num;
		ptr = ptr2;
		if ((nint)ptr2 != (nint)ptr3)
		{
			do
			{
				cmu(ptr);
				ptr = (NodeTypeAccessor*)((nint)ptr + 84);
			}
			while ((nint)ptr != (nint)ptr3);
		}
		*(int*)((nint)self + 4) = (int)((nint)ptr2);
	}

	/// <summary>
	/// Copies the integers at offsets 0, 28 and 32 and moves the strings at 4, 36 and 60.
	/// </summary>
	internal unsafe static NodeTypeAccessor* MoveAssignNodeType(NodeTypeAccessor* self, NodeTypeAccessor* other)
	{
		*(int*)self = *(int*)other;
		MoveAssignString((std.ak*)((nint)self + 4), (std.ak*)((nint)other + 4));
		*(int*)((nint)self + 28) = *(int*)((nint)other + 28);
		*(int*)((nint)self + 32) = *(int*)((nint)other + 32);
		MoveAssignString((std.ak*)((nint)self + 36), (std.ak*)((nint)other + 36));
		MoveAssignString((std.ak*)((nint)self + 60), (std.ak*)((nint)other + 60));
		return self;
	}

	internal unsafe static std.nr* VectorEndD(std.ne* self, std.nr* result)
	{
		*(int*)result = *(int*)((nint)self + 4);
		return result;
	}

	internal unsafe static std.nr* VectorBeginD(std.ne* self, std.nr* result)
	{
		*(int*)result = *(int*)self;
		return result;
	}

	/// <summary>
	/// Uses the same 36-byte move as MoveKeywordActionRange: integers at 0, 4 and 8, and a string
	/// at 12.
	/// </summary>
	internal unsafe static NodeParameterRefAccessor* MoveNodeParameterRefRange(NodeParameterRefAccessor* _First, NodeParameterRefAccessor* _Last, NodeParameterRefAccessor* _Dest)
	{
		NodeParameterRefAccessor* ptr = _Dest;
		NodeParameterRefAccessor* ptr2 = _First;
		if ((nint)_First != (nint)_Last)
		{
			NodeParameterRefAccessor* ptr3;
			int num = (int)((nint)_First - (nint)_Dest);
			do
			{
				*(int*)ptr = *(int*)ptr2;
				*(int*)((nint)ptr + 4) = *(int*)((nint)ptr + num + 4);
				ptr3 = (NodeParameterRefAccessor*)((nint)ptr2 + 12);
				*(int*)((nint)ptr + 8) = *(int*)((nint)ptr3 - 4);
				MoveAssignString((std.ak*)((nint)ptr + 12), (std.ak*)ptr3);
				ptr = (NodeParameterRefAccessor*)((nint)ptr + 36);
				ptr2 = (NodeParameterRefAccessor*)((nint)ptr2 + 36);
			}
			while ((nint)ptr2 != (nint)_Last);
		}
		return ptr;
	}

	/// <summary>
	/// This method and the next two only return addresses inside the object: 48 bytes into the
	/// row-set column, 56 into the table column and 12 into the index definition. They read no
	/// memory.
	/// </summary>
	internal unsafe static wps.CDbRowSetColumn* GetRowSetColumnValue(wps.CDbRowSetColumn* self)
	{
		return (wps.CDbRowSetColumn*)((nint)self + 48);
	}

	internal unsafe static wps.CDbRowSetColumn* GetTableColumnRowSet(wps.CDbTableColumn* self)
	{
		return (wps.CDbRowSetColumn*)((nint)self + 56);
	}

	internal unsafe static wps.CDbTableIndexDef* GetIndexDefColumns(wps.CDbTableIndexDef* self)
	{
		return (wps.CDbTableIndexDef*)((nint)self + 12);
	}

	/// <summary>
	/// Calls aaApi_GetNumericSetting with 128, discards the value it returns, and always reports 1.
	/// </summary>
	internal static int ReloadSqlSettings()
	{
		aaApi_GetNumericSetting(128);
		return 1;
	}

	/// <summary>
	/// Returns 1 only when the last aaApi error id is 55502, after making the same
	/// aaApi_GetNumericSetting(128) call as ReloadSqlSettings. Any other error id returns 0 without
	/// that call.
	/// </summary>
	internal static int ShouldRetrySql()
	{
		if (55502 != aaApi_GetLastErrorId())
		{
			return 0;
		}
		aaApi_GetNumericSetting(128);
		return 1;
	}

	/// <summary>
	/// Retries exactly once when the first call returns null and ShouldRetrySql agrees. The second
	/// result is returned as it is, null included.
	/// </summary>
	internal unsafe static void* SqlSelectDataBufferWithRetry(char* lpcstrcSql, _AABINDREQ_stc* pColumnBind)
	{
		void* ptr = aaApi_SqlSelectDataBuffer(lpcstrcSql, pColumnBind);
		if (!(0 != (nint)ptr) && ShouldRetrySql() != 0)
		{
			return aaApi_SqlSelectDataBuffer(lpcstrcSql, pColumnBind);
		}
		return ptr;
	}

	/// <summary>
	/// Here failure shows as a negative return value, and the same single retry applies.
	/// </summary>
	internal unsafe static int SqlSelectWithRetry(char* lpctstrSql, _AABINDREQ_stc* pColumnBind, int* lplColCount)
	{
		int num = aaApi_SqlSelect(lpctstrSql, pColumnBind, lplColCount);
		if (0 > num && ShouldRetrySql() != 0)
		{
			return aaApi_SqlSelect(lpctstrSql, pColumnBind, lplColCount);
		}
		return num;
	}

	/// <summary>
	/// aaApi_ExecuteSqlStatement reports failure as 0, so only a 0 result can trigger the one
	/// retry.
	/// </summary>
	internal unsafe static int ExecuteSqlWithRetry(char* lpctstrSql)
	{
		int num = aaApi_ExecuteSqlStatement(lpctstrSql);
		if (num == 0 && ShouldRetrySql() != 0)
		{
			return aaApi_ExecuteSqlStatement(lpctstrSql);
		}
		return num;
	}

	/// <summary>
	/// Moves ownership of the pointer at offset 4 from oPtr to self; each side's byte at offset 0
	/// is its owns flag. If the pointers differ, self releases its own owned pointer and takes
	/// oPtr's flag. If they are equal, self owns it if either did, so the block stays owned exactly
	/// once. oPtr always loses its flag, and self-assignment does nothing.
	/// </summary>
	internal unsafe static Bentley.ProjectWise.Utils.am* MoveAssignOwnedPointer(Bentley.ProjectWise.Utils.am* self, Bentley.ProjectWise.Utils.am* oPtr)
	{
		if ((nint)self != (nint)oPtr)
		{
			if (*(int*)((nint)self + 4) != *(int*)((nint)oPtr + 4))
			{
				if (*(byte*)self != 0)
				{
					ReleaseOwnedPointer(self);
				}
				*(byte*)self = *(byte*)oPtr;
			}
			else if (*(byte*)oPtr != 0)
			{
				*(sbyte*)self = 1;
			}
			*(sbyte*)oPtr = 0;
			*(int*)((nint)self + 4) = *(int*)((nint)oPtr + 4);
		}
		return self;
	}

	/// <summary>
	/// Copies the bind-column entries with memmove and returns _Dest advanced by the number of
	/// bytes copied.
	/// </summary>
	internal unsafe static _AASQLBINDCOL_stc* CopyBindColumnRange(_AASQLBINDCOL_stc* _First, _AASQLBINDCOL_stc* _Last, _AASQLBINDCOL_stc* _Dest)
	{
		uint num = (uint)(int)((nint)_Last - (nint)_First);
		memmove((void*)_Dest, (void*)_First, num);
		return (_AASQLBINDCOL_stc*)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Compares _Count UTF-16 units as unsigned numbers, returning -1 or 1 at the first difference
	/// and 0 when all match or _Count is 0. It does not stop at a terminator. Example: "ab" against
	/// "ac" with count 2 finds 0x62 &lt; 0x63 at index 1 and returns -1.
	/// </summary>
	internal unsafe static int CompareChars(char* _First1, char* _First2, uint _Count)
	{
		char* ptr;
		char* ptr2;
		uint num;
		if (_Count == 0u)
		{
			return 0;
		}
		num = _Count;
		ptr2 = _First2;
		ptr = _First1;
		do
		{
			if (*(ushort*)ptr != *(ushort*)ptr2)
			{
				int num2 = -1;
				if ((uint)(*(ushort*)ptr) >= (uint)(*(ushort*)ptr2))
				{
					num2 = -num2;
				}
				return num2;
			}
			ptr = (char*)((nint)ptr + 2);
			ptr2 = (char*)((nint)ptr2 + 2);
			num = num - 1u;
		}
		while (0u < num);
		return 0;
	}

	internal static void DoNothing()
	{
	}

	/// <summary>
	/// Returns 1 when the last aaApi error id is one of the seven values listed, and 0 for any
	/// other. The error id is read once and not cleared.
	/// </summary>
	internal static int IsIgnorableError()
	{
		int num = aaApi_GetLastErrorId();
		int result;
		if (50006 != num && 52513 != num && 55028 != num && 56012 != num && 58148 != num && 60024 != num && 90122 != num)
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Passes the holder to the am overload, which reads the same layout: an owns byte at offset 0
	/// and a pointer at offset 4.
	/// </summary>
	internal unsafe static void ReleaseOwnedPointer(Bentley.ProjectWise.Utils.aj* self)
	{
		ReleaseOwnedPointer((Bentley.ProjectWise.Utils.am*)self);
	}

	/// <summary>
	/// Follows the ReleaseApiMemory pattern but frees through FreeNative. The pointer word is
	/// zeroed even when the holder owned nothing.
	/// </summary>
	internal unsafe static void ReleaseOwnedPointer(Bentley.ProjectWise.Utils.am* self)
	{
		if (*(byte*)self != 0)
		{
			uint num = (uint)(*(int*)((nint)self + 4));
			if (0u != num)
			{
				FreeNative((void*)num);
			}
			*(sbyte*)self = 0;
		}
		*(int*)((nint)self + 4) = 0;
	}

	/// <summary>
	/// Skips self-assignment; otherwise it calls bou with _Right, 0 and uint.MaxValue.
	/// </summary>
	internal unsafe static std.ak* AssignString(std.ak* self, std.ak* _Right)
	{
		if ((nint)self != (nint)_Right)
		{
			bou(self, _Right, 0u, uint.MaxValue);
		}
		return self;
	}

	/// <summary>
	/// Throws ModuleLoadExceptionHandlerException carrying both the exception that stopped the load
	/// and the one raised while cleaning up after it. nestedException may be null.
	/// </summary>
	internal static void ThrowNestedModuleLoadException(Exception innerException, Exception nestedException)
	{
		throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
	}

	internal static void ThrowModuleLoadException(string errorMessage)
	{
		throw new ModuleLoadException(errorMessage);
	}

	internal static void ThrowModuleLoadException(string errorMessage, Exception innerException)
	{
		throw new ModuleLoadException(errorMessage, innerException);
	}

	/// <summary>
	/// Adds handler to ModuleUninitializer's list. InitializeUninitializer uses this to register
	/// OnDomainUnload.
	/// </summary>
	internal static void RegisterModuleUninitializer(EventHandler handler)
	{
		ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
	}

	/// <summary>
	/// Builds a System.Guid from the native 16-byte layout: a 32-bit value at offset 0, 16-bit
	/// values at 4 and 6, and single bytes at 8 to 15, in the order the Guid constructor takes
	/// them.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static Guid ToClrGuid(_GUID* guid)
	{
		Guid result = new Guid((uint)(*(int*)guid), (ushort)(*(short*)((nint)guid + 4)), (ushort)(*(short*)((nint)guid + 6)), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
		return result;
	}

	/// <summary>
	/// Returns false while __scrt_native_dllmain_reason is 0 or 1, and true for any larger value.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool __scrt_is_safe_for_managed_code()
	{
		int num;
		if (__scrt_native_dllmain_reason > 1u)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	/// <summary>
	/// Keeps a boxed int alive for the call, ignores cookie and returns 0.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static int DefaultDomainInitCallback(void* cookie)
	{
		GC.KeepAlive(2147483647);
		return 0;
	}

	/// <summary>
	/// True when dtk() holds and bki is false, or when dtl() holds, bkp is false and the native
	/// startup state is still uninitialized. &amp;&amp; binds tighter than ||, so the startup-state
	/// test belongs only to the second case.
	/// </summary>
	[SecuritySafeCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeInitializationRequired()
	{
		int num;
		if (dtk() && !bki || dtl() && !bkp && __scrt_current_native_startup_state == __scrt_native_startup_state.uninitialized)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		return (byte)num != 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool GetInitializedFlag()
	{
		return bkg;
	}

	/// <summary>
	/// This and the following Reset methods each put one start-up field back to its initial value:
	/// 0, false or Progress.NotStarted.
	/// </summary>
	internal static void ResetInitialized()
	{
		Initialized = 0;
	}

	internal static void ResetUninitialized()
	{
		Uninitialized = 0;
	}

	internal static void ResetIsDefaultDomain()
	{
		IsDefaultDomain = false;
	}

	internal static void ResetInitializedPerProcess()
	{
		InitializedPerProcess = Progress.NotStarted;
	}

	internal static void ResetInitializedPerAppDomain()
	{
		InitializedPerAppDomain = Progress.NotStarted;
	}

	internal static void ResetInitializedVtables()
	{
		InitializedVtables = Progress.NotStarted;
	}

	internal static void ResetInitializedNative()
	{
		InitializedNative = Progress.NotStarted;
	}

	/// <summary>
	/// Sets this step's message before dto runs, so a failure inside dto leaves that text in the GC
	/// root that GetGcRootString reads.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static void InitializeDefaultAppDomain(LanguageSupport* self)
	{
		SetGcRootString((nu*)self, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		dto();
	}

	/// <summary>
	/// Stores its own failure message before registering OnDomainUnload for the unload events.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void InitializeUninitializer(LanguageSupport* self)
	{
		SetGcRootString((nu*)self, "The C++ module failed to load during registration for the unload events.\n");
		RegisterModuleUninitializer(OnDomainUnload);
	}

	[SecurityCritical]
	internal static void RunAppExitCallbacks()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs _exit_callback and clears bki. Only when bkm is set does it call _cexit, return the
	/// native startup state to uninitialized and clear bkm. bkp is cleared in every case, and 0 is
	/// returned.
	/// </summary>
	[SecurityCritical]
	internal unsafe static int UninitializeDefaultDomain(void* cookie)
	{
		_exit_callback();
		bki = false;
		if (bkm)
		{
			_cexit();
			__scrt_current_native_startup_state = __scrt_native_startup_state.uninitialized;
			bkm = false;
		}
		bkp = false;
		return 0;
	}

	/// <summary>
	/// Runs its work at most once: Initialized must be non-zero and Interlocked.Exchange must find
	/// Uninitialized still 0. It then decrements bkj, runs the app exit callbacks, and calls duf
	/// only if that decrement reached 0.
	/// </summary>
	[SecurityCritical]
	[PrePrepareMethod]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void OnDomainUnload(object sender, EventArgs e)
	{
		if (Initialized != 0 && Interlocked.Exchange(ref Uninitialized, 1) == 0)
		{
			// The decrement happens before the callbacks run, so the zero test uses the count as
			// it stood at entry.
			bool flag = Interlocked.Decrement(ref bkj) == 0;
			RunAppExitCallbacks();
			if (flag)
			{
				duf();
			}
		}
	}

	/// <summary>
	/// Reverses the bkj increment made in InitializeLanguageSupport and runs the exit callbacks,
	/// the same sequence as OnDomainUnload. Anything thrown during this is wrapped together with
	/// innerException. The second catch covers thrown objects that are not Exception.
	/// </summary>
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	internal unsafe static void Cleanup(LanguageSupport* self, Exception innerException)
	{
		try
		{
			bool flag = Interlocked.Decrement(ref bkj) == 0;
			RunAppExitCallbacks();
			if (flag)
			{
				duf();
			}
		}
		catch (Exception nestedException)
		{
			ThrowNestedModuleLoadException(innerException, nestedException);
		}
		catch
		{
			ThrowNestedModuleLoadException(innerException, null);
		}
	}

	/// <summary>
	/// Allocates the GC handle that later holds the failure message. This must run before
	/// InitializeLanguageSupport, and DestructLanguageSupport frees the handle again.
	/// </summary>
	[SecurityCritical]
	internal unsafe static LanguageSupport* ConstructLanguageSupport(LanguageSupport* self)
	{
		AllocGcRoot((nu*)self);
		return self;
	}

	[SecurityCritical]
	internal unsafe static void DestructLanguageSupport(LanguageSupport* self)
	{
		FreeGcRoot((nu*)self);
	}

	/// <summary>
	/// Sets a default failure message, counts this load in bkj, then runs duc. The increment sits
	/// in the finally of an empty try inside a constrained region so it completes as a unit, and
	/// flag records that it happened. If anything later throws, Cleanup undoes the count, then
	/// ModuleLoadException carries the message currently in the GC root, possibly replaced by a
	/// later SetGcRootString.
	/// </summary>
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	internal unsafe static void InitializeLanguageSupport(LanguageSupport* self)
	{
		bool flag = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			SetGcRootString((nu*)self, "The C++ module failed to load.\n");
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref bkj);
				flag = true;
			}
			duc(self);
		}
		catch (Exception ex)
		{
			if (flag)
			{
				Cleanup(self, ex);
			}
			ThrowModuleLoadException(GetGcRootString((nu*)self), ex);
		}
		catch
		{
			if (flag)
			{
				Cleanup(self, null);
			}
			ThrowModuleLoadException(GetGcRootString((nu*)self), null);
		}
	}

	/// <summary>
	/// The first word holds a GCHandle stored as an int; here it is turned back into a GCHandle so
	/// its target can be read. SetGcRootString and FreeGcRoot decode the word the same way, and
	/// AllocGcRoot must have run first.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static string GetGcRootString(nu* self)
	{
		IntPtr t2 = new IntPtr(*(int*)self);
		GCHandle gchandle = (GCHandle)(IntPtr)t2;
		return (string)gchandle.Target;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static nu* SetGcRootString(nu* self, string value)
	{
		IntPtr v = new IntPtr(*(int*)self);
		GCHandle gchandle = (GCHandle)(IntPtr)v;
		gchandle.Target = value;
		return self;
	}

	/// <summary>
	/// Frees the handle and zeroes the word, so the holder no longer refers to a freed handle.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeGcRoot(nu* self)
	{
		IntPtr t2 = new IntPtr(*(int*)self);
		GCHandle gchandle = (GCHandle)(IntPtr)t2;
		gchandle.Free();
		*(int*)self = 0;
	}

	/// <summary>
	/// Allocates a normal handle with a null target and keeps its value in the first word;
	/// SetGcRootString fills the target later.
	/// </summary>
	[SecuritySafeCritical]
	[DebuggerStepThrough]
	internal unsafe static nu* AllocGcRoot(nu* self)
	{
		*(int*)self = (int)((IntPtr)GCHandle.Alloc(null)).ToPointer();
		return self;
	}

	/// <summary>
	/// Returns the stored handle boxed as a ValueType, or null when LockHandle is null.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static ValueType GetLockHandle()
	{
		if (LockHandle != null)
		{
			IntPtr value = new IntPtr(LockHandle);
			return (ValueType)GCHandle.FromIntPtr(value);
		}
		return null;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void SetLockObject(object value)
	{
		LockHandle = null;
		dus(value);
	}

	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	[DebuggerStepThrough]
	internal static bool IsLockInitialized()
	{
		int num;
		if (dut() == null)
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		return (byte)num != 0;
	}

	/// <summary>
	/// When no lock object exists, creates a new one and restarts the count at 0, then counts this
	/// caller. Two calls on a fresh module leave LockRefCount at 2.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static void AddLockRef()
	{
		if (!IsLockInitialized())
		{
			SetLockObject(new object());
			LockRefCount = 0;
		}
		LockRefCount++;
	}

	/// <summary>
	/// Decrements the count and calls duu when it reaches exactly 0.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static void ReleaseLockRef()
	{
		LockRefCount--;
		if (LockRefCount == 0)
		{
			duu();
		}
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EnterLock()
	{
		Monitor.Enter(dut());
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void ExitLock()
	{
		Monitor.Exit(dut());
	}

	/// <summary>
	/// Enters the monitor only when a lock object exists, and reports whether it did. A caller
	/// should pair a true result with TryExitLock, as _atexit_helper does in its finally.
	/// </summary>
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	[DebuggerStepThrough]
	internal static bool TryEnterLock()
	{
		bool flag = false;
		if (IsLockInitialized())
		{
			EnterLock();
			flag = true;
		}
		return flag;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryExitLock()
	{
		bool flag = false;
		if (IsLockInitialized())
		{
			ExitLock();
			flag = true;
		}
		return flag;
	}

	/// <summary>
	/// Adds a reference, creating the lock on first use, and reports whether a lock object now
	/// exists.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool InitializeLock()
	{
		AddLockRef();
		return IsLockInitialized();
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void UninitializeLock()
	{
		ReleaseLockRef();
	}

	/// <summary>
	/// Appends func to an exit list whose begin and end pointers are stored encoded, growing the
	/// block when it is full. All of this runs inside the monitor taken by TryEnterLock and
	/// released in the finally. Returns 0 once func is stored. Returns -1 for a null func, when no
	/// lock object exists, or when even the smallest growth step fails.
	/// </summary>
	[SecurityCritical]
	internal unsafe static int _atexit_helper(delegate*<void> func, uint* __pexit_list_size, delegate*<void>** __ponexitend_e, delegate*<void>** __ponexitbegin_e)
	{
		bool flag = true;
		delegate*<void> registered = null;
		if (func == null)
		{
			return -1;
		}
		if (TryEnterLock() == flag)
		{
			try
			{
				delegate*<void>* ptr = (delegate*<void>*)DecodePointer(*__ponexitbegin_e);
				delegate*<void>* ptr2 = (delegate*<void>*)DecodePointer(*__ponexitend_e);
				// num is the used size in bytes, so num >> 2 is the number of 4-byte entries
				// already stored.
				int num = (int)((nint)ptr2 - (nint)ptr);
				// Grows once the entries in use reach the capacity minus one. Example: capacity 32
				// with 32 entries in use gives 31 < 32, so the list grows. With 31 in use it does
				// not grow, and the new entry fills the last slot.
				if (*__pexit_list_size - 1u < ((uint)num >> 2))
				{
					try
					{
						// Grows the block by its current byte size, capped at 2048 bytes, and the
						// capacity by the same amount in entries, capped at 512. Example: capacity
						// 32 is 128 bytes, so the block becomes 256 bytes and the capacity 64. At
						// capacity 1000 the block grows by 2048 bytes and the capacity by 512.
						uint num2 = *__pexit_list_size * 4u;
						uint num3;
						if (num2 < 2048u)
						{
							num3 = num2;
						}
						else
						{
							num3 = 2048u;
						}
						IntPtr ptr3 = new IntPtr((int)(num2 + num3));
						IntPtr ptr4 = Marshal.ReAllocHGlobal(new IntPtr((void*)ptr), ptr3);
						// ReAllocHGlobal may move the block, so the end pointer is rebuilt from
						// the new base plus the old used size.
						ptr2 = (delegate*<void>*)((nint)ptr4.ToPointer() + num);
						ptr = (delegate*<void>*)ptr4.ToPointer();
						uint num4 = *__pexit_list_size;
						uint num5;
						if (512u < num4)
						{
							num5 = 512u;
						}
						else
						{
							num5 = num4;
						}
						*__pexit_list_size = num4 + num5;
					}
					catch (OutOfMemoryException)
					{
						// If the large step runs out of memory, a second attempt asks for room for
						// only four more entries, 16 bytes, starting from the unchanged original
						// block.
						IntPtr ptr6 = new IntPtr((int)(*__pexit_list_size * 4u + 16u));
						IntPtr ptr7 = Marshal.ReAllocHGlobal(new IntPtr((void*)ptr), ptr6);
						// Moves the end pointer by the distance between the new base and the old
						// one.
						ptr2 = (delegate*<void>*)((nint)ptr7.ToPointer() - (nint)ptr + (nint)ptr2);
						ptr = (delegate*<void>*)ptr7.ToPointer();
						*__pexit_list_size = *__pexit_list_size + 4u;
					}
				}
				*ptr2 = func;
				// func goes into the first free slot, and the new end is one 4-byte slot later.
				// Both pointers are encoded again before being stored back.
				delegate*<void>* ptr8 = (delegate*<void>*)((nint)ptr2 + 4);
				registered = func;
				*__ponexitbegin_e = (delegate*<void>*)EncodePointer(ptr);
				*__ponexitend_e = (delegate*<void>*)EncodePointer(ptr8);
			}
			catch (OutOfMemoryException)
			{
			}
			finally
			{
				TryExitLock();
			}
			// registered is set only after the store has succeeded. An OutOfMemoryException from
			// the fallback therefore leaves it null, and the call returns -1.
			if (registered != null)
			{
				return 0;
			}
		}
		return -1;
	}

	/// <summary>
	/// Takes a lock reference and, if a lock object exists, allocates a 128-byte list of 32
	/// four-byte entries. Its encoded pointer goes into both bkz and bld, so the list starts empty;
	/// bla is set to 32 and the method returns 1. Otherwise it returns 0.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static int _initatexit_m()
	{
		bool flag = true;
		int result = 0;
		if (InitializeLock() == flag)
		{
			IntPtr t = Marshal.AllocHGlobal(128);
			bkz = (delegate*<void>*)EncodePointer(t.ToPointer());
			bld = bkz;
			bla = 32u;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Sets up the app-domain list fields the same way. It returns 1 even when no lock object
	/// exists and nothing was allocated.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static int _initatexit_app_domain()
	{
		bool flag = true;
		if (InitializeLock() == flag)
		{
			__onexitbegin_app_domain = (delegate*<void>*)EncodePointer(Marshal.AllocHGlobal(128).ToPointer());
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32u;
		}
		return 1;
	}

	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// The incoming value is never called. Its low 32 bits are read as a method token of this
	/// module and resolved to a RuntimeMethodHandle, and that method's native entry point is
	/// returned.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static delegate*<void*> ResolveFunctionPointer(delegate*<void*> methodToken)
	{
		ModuleHandle moduleHandle = GetThisModuleHandle();
		RuntimeMethodHandle runtimeMethodHandle = moduleHandle.ResolveMethodHandle((int)methodToken);
		IntPtr functionPointer = runtimeMethodHandle.GetFunctionPointer();
		return (delegate*<void*>)functionPointer.ToPointer();
	}
}
