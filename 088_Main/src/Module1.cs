/*
 * Provides the managed side of a mixed native and managed C++ module. It declares native entry
 * points: C runtime, Win32 window calls, dialog and property-page calls, and aaApi calls. It also
 * holds small helpers that read native structures at fixed byte offsets, and the module's
 * start-up, unload and exit-list logic. Managed objects that native structures must point at are
 * kept in GCHandle slots: an Alloc helper stores a fresh empty handle in the slot, Set and Get
 * swap and read its Target, and Free releases it and nulls the slot. Loading runs through
 * LoadModuleSafely, and unloading runs once through OnAppDomainUnload. Exit callbacks go into
 * growable lists of encoded function pointers, guarded by a reference-counted Monitor lock.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

internal partial class Module1
{
    /// <summary>
    /// FixedAddressValueType pins each of these statics at one address, so native code can keep a
    /// pointer to the field. ShutdownStarted is swapped to 1 with Interlocked.Exchange in
    /// OnAppDomainUnload, so the unload work runs at most once even if the handler is raised again.
    /// </summary>
    [FixedAddressValueType]
    internal static int ShutdownStarted;
    /// <summary>
    /// InitState, UnloadState, StartupState and RegistrationState are only written here by the
    /// matching Reset methods, which set each back to b.Progress.State.Zero.
    /// </summary>
    [FixedAddressValueType]
    internal static b.Progress.State InitState;
    /// <summary>
    /// Cleared to false by ResetInitFlag; nothing in this class sets it to true.
    /// </summary>
    [FixedAddressValueType]
    internal static bool InitializedFlag;
    [FixedAddressValueType]
    internal static b.Progress.State UnloadState;
    /// <summary>
    /// OnAppDomainUnload does nothing while this is 0; ResetUnloadCount puts it back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int UnloadEventsRegistered;
    [FixedAddressValueType]
    internal static b.Progress.State StartupState;
    [FixedAddressValueType]
    internal static b.Progress.State RegistrationState;
    /// <summary>
    /// Capacity of the app-domain exit list, counted in 4-byte entries rather than bytes.
    /// _initatexit_app_domain starts it at 32 for a 128-byte block, and _atexit_helper raises it
    /// when the list fills.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;
    /// <summary>
    /// Start of the app-domain exit list, stored only in EncodePointer form; it must go through
    /// DecodePointer before any use.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_app_domain;
    /// <summary>
    /// One past the last used entry of the app-domain exit list, also encoded; it equals the start
    /// while the list is empty.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_app_domain;
    /// <summary>
    /// When non-null, GetStoredValue turns this pointer back into a GCHandle; SetStoredValue clears
    /// it before handing a new value to akl.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe void* GcHandleCookie;
    /// <summary>
    /// Counts AcquireOnce calls not yet matched by ReleaseOnce; IncrementLockCount restarts it at 0
    /// whenever no stored value exists, and DecrementLockCount calls akn when it drops to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int ReferenceCount;

    /// <summary>
    /// Reverses EncodePointer; _atexit_helper runs both exit-list pointers through this before
    /// reading or growing the list.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
    [SecurityCritical]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* DecodePointer(void* Ptr);

    /// <summary>
    /// Exit-list pointers are kept only in encoded form and re-encoded after every change, so a raw
    /// pointer is never left in the statics.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
    [SecurityCritical]
    [SuppressUnmanagedCodeSecurity]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    public static extern unsafe void* EncodePointer(void* Ptr);

    /// <summary>
    /// Declared with the Unmanaged implementation flag and no DllImport, so the body is native code
    /// rather than an export looked up at run time; the same holds for every declaration below that
    /// lacks DllImport.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe ATL.CAtlComModule* ComModuleCreate(ATL.CAtlComModule* module);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ComModuleDestroy(ATL.CAtlComModule* module);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ComModuleRelease(ATL.CAtlComModule* module);

    /// <summary>
    /// ThisCall passes the first argument as the native object pointer, so the argument order must
    /// match the native member function with the object first.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.locale.id* LocaleIdInit(std.locale.id* id, uint value);

    /// <summary>
    /// Native allocation operator; AllocBlock and the Allocate*Array helpers go through it, and the
    /// matching release is delete.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* @new(uint size);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxQueryExceptionSize();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxDetectRethrow(void* exceptionRecord);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void _CxxThrowException(void* exceptionObject, _s__ThrowInfo* throwInfo);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void __CxxUnregisterExceptionObject(void* storage, int rethrow);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void delete(void* block);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetLastError();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxExceptionFilter(void* exceptionRecord, void* type, int adjectives, void* handler);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ArrayDelete(void* block);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxRegisterExceptionObject(void* exceptionPointers, void* storage);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void free(void* block);

    /// <summary>
    /// Used by MoveRange and CopyRangeGu; memmove is used rather than a plain copy so overlapping
    /// source and destination ranges still copy correctly.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* memmove(void* destination, void* source, uint size);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ThrowOutOfRange(sbyte* message);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ThrowLengthError(sbyte* message);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.exception* ExceptionCopy(std.exception* exception, std.exception* source);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ExceptionDestroy(std.exception* exception);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void ThrowBadAlloc();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* AllocNarrowBuffer(int size);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* AllocNarrowBufferAlt(int size);

    /// <summary>
    /// Takes the template as a wide-character pointer; the overload further down passes a numeric
    /// resource id in that pointer instead.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int DialogCreate(CDialog* dialog, char* templateName, CWnd* parent);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int EnableWindow(HWND__* window, int enable);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int PropertyPagePreTranslate(CPropertyPage* page, tagMSG* message);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern unsafe bool DialogPreTranslate(CDialog* dialog, tagMSG* message);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int SetWindowPos(HWND__* window, HWND__* insertAfter, int x, int y, int cx, int cy, uint flags);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int WndBaseResize(CWnd* window);

    /// <summary>
    /// The U1 markers make the bool argument and result travel as a single byte, matching a native
    /// one-byte bool rather than a 4-byte value.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern unsafe bool ExternalPreTranslateHook(ConnectProjectsIntegration.Main.WndUtils.ExternalPreTranslateWindowsRegistry* registry, HWND__* window, [MarshalAs(UnmanagedType.U1)] bool register);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HWND__* aaApi_GetOwnerWindow(HWND__* window, HWND__** owner);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_SetLastError(int errorId, char* message, char* details);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int GetClientRect(HWND__* window, tagRECT* rect);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int WndSetFlag(CWnd* window, int flag);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int DialogGetHandle(CDialog* dialog);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ExternalPreTranslateRelease(ConnectProjectsIntegration.Main.WndUtils.ExternalPreTranslateWindowsRegistry* registry);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe ConnectProjectsIntegration.Main.WndUtils.ExternalPreTranslateWindowsRegistry* ExternalPreTranslateCreate(ConnectProjectsIntegration.Main.WndUtils.ExternalPreTranslateWindowsRegistry* registry);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void PropertyPageBaseInit(CPropertyPage* page);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe CPropertyPage* PropertyPageOffset(CPropertyPage* page, uint templateId, uint captionId, uint size);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe CRuntimeClass* GetRuntimeClass();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void CExceptionDestroy(CException* exception);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe _PROPSHEETPAGEW* PropertyPageSheetPage(CPropertyPage* page);

    /// <summary>
    /// The DmsDataBuffer calls take the raw buffer handle; the helpers below read that handle from
    /// offset 4 of an aac.CDmsBuffer before calling them.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_DmsDataBufferGetNumericProperty(void* buffer, int propertyId, int index);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_DmsDataBufferGetCount(void* buffer);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_SelectProjectDataBuffer(int projectId);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void aaApi_DmsDataBufferFree(void* buffer);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int aaApi_ShowLastError();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe char* aaApi_GetResourceStringByTableName(char* tableName, uint stringId);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_ExtendLastError(int errorId, char* message, char* details);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int aaApi_GetLastErrorId();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void MaintainStateRestore(AFX_MAINTAIN_STATE2* state);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe AFX_MODULE_STATE* AfxGetStaticModuleState();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe AFX_MAINTAIN_STATE2* MaintainStateInit(AFX_MAINTAIN_STATE2* state, AFX_MODULE_STATE* moduleState);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe Bentley.NativeLogging.ILogger* GetNativeLogger(char* name);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_AddPreviewControlView(uint flags, HWND__* window, int viewType, uint* viewId);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_RegisterItemType(_AATYPEINFO* typeInfo);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_GetItemType(_AATYPEINFO* typeInfo);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HWND__* aaApi_GetMainDocumentList();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ShowWindow(HWND__* window, int command);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int IsWindowVisible(HWND__* window);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int IsWindow(HWND__* window);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe _GUID* aaApi_DmsDataBufferGetGuidProperty(void* buffer, int propertyId, int index);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_SelectRichProjectOfFolder(int folderId);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_ActivateDatasourceByHandle(void* datasource);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_GetActiveDatasource();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ScreenToClient(HWND__* window, tagPOINT* point);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int GetWindowRect(HWND__* window, tagRECT* rect);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HWND__* GetParent(HWND__* window);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* FeatureUserDataGet(aac.FeatureUserData* data);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void aaApi_RecordFeatureUsageByCommand2(uint commandId, void* userData, _SYSTEMTIME* time);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int FeatureUserDataSet(aac.FeatureUserData* data, int value);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void FeatureUserDataReset(aac.FeatureUserData* data);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe aac.FeatureUserData* FeatureUserDataNext(aac.FeatureUserData* data);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int wcscpy_s(char* destination, uint size, char* source);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_Malloc(uint size);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int FeatureUserDataSet(aac.FeatureUserData* data, _GUID* value);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_GUIDSelectProjectDataBuffer(_GUID* projectGuid);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_SendNotifyMessage(__AANOTIFY* notification);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_GetLicenseStatus(int* status, int* type, int* daysLeft, int* flags);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe char* aaApi_GetWinCultureCode();

    /// <summary>
    /// Native release of a std.gw value; ReleaseGwPtr forwards to it.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void BasicStringRelease(std.gw* value);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ReleaseHiBuffer(std.hi* buffer);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ReleaseHmBuffer(std.hm* buffer);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.gv* AssignGv(std.gv* target, std.gv* source);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.gv* MoveAssignGv(std.gv* target, std.gv* source);

    /// <summary>
    /// Receives the iterator by value and returns the element pointer it wraps; CopyRangeGu calls
    /// it on both ends of a range to get raw bounds.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HWND__** GetGuBegin(std.gu iterator);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe CWinThread* AfxGetThread();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe AFX_MODULE_STATE* AfxGetModuleState();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.exception* ExceptionCopy(std.exception* exception, sbyte** message);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern unsafe bool FilterMessage(tagMSG* message);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int SendMessageW(HWND__* window, uint message, uint wParam, int lParam);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int WndPreTranslateMessage(CWnd* window, tagMSG* message);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void WndReleaseBase(CWnd* window);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe CWnd* WndGetRelatedWindow(CWnd* window);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HWND__* WndDetach(CWnd* window);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int WndAttach(CWnd* window, HWND__* handle);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* _getFiberPtrId();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _amsg_exit(int code);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void __security_init_cookie();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void Sleep(uint milliseconds);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _cexit();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* exceptionPointers);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void terminate();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int InternalDllMain(HINSTANCE__* instance, uint reason, void* reserved);

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int AfxIsModuleDll();

    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HINSTANCE__* AfxGetInstanceHandleHelper();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int RawDllMain(HINSTANCE__* instance, uint reason, void* reserved);

    /// <summary>
    /// Placement form of delete with an empty body, so the guarded copy helpers that call it after
    /// a failed copy free nothing and the storage stays with its owner.
    /// </summary>
    internal static unsafe void delete(void* block, void* place)
    {
    }

    /// <summary>
    /// Always reports 0 and does no work.
    /// </summary>
    internal static int _AfxInitManaged()
    {
        return 0;
    }

    /// <summary>
    /// Registers aai on the exit list through _atexit_m, so aai is called when that list is run.
    /// </summary>
    internal static unsafe void RegisterExitCallback()
    {
        _atexit_m(&aai);
    }

    /// <summary>
    /// Casts the runtime_error to its std.exception base and hands it to ExceptionDestroy.
    /// </summary>
    internal static unsafe void ThrowRuntimeError(std.runtime_error* error)
    {
        ExceptionDestroy((std.exception*)error);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ErrorConditionEquals(std.error_condition* condition, std.error_condition* other)
    {
        // Layout here is an int value at offset 0 and a category pointer at offset 4; two
        // conditions match only when both category and value are equal, and the category is
        // checked first.
        return *(void**)((nint)condition + 4) == *(void**)((nint)other + 4) && *(int*)condition == *(int*)other;
    }

    /// <summary>
    /// Fills an error_condition in place with the value at offset 0 and the category at offset 4,
    /// and returns the same pointer so calls can be chained.
    /// </summary>
    internal static unsafe std.error_condition* ErrorConditionAssign(std.error_category* category, std.error_condition* condition, int errorValue)
    {
        *(int*)condition = errorValue;
        *(std.error_category**)((nint)condition + 4) = category;
        return condition;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ErrorCodeEquals(std.error_category* category, std.error_code* code, int errorValue)
    {
        // Compares the stored category pointer by identity and the value at offset 0; for example,
        // value 5 in category C matches only (C, 5), not value 5 in any other category.
        return *(std.error_category**)((nint)code + 4) == category && *(int*)code == errorValue;
    }

    /// <summary>
    /// Replaces the contents of a narrow string buffer with a NUL-terminated source.
    /// </summary>
    internal static unsafe NativeBuffer* StringAssignNarrow(NativeBuffer* text, sbyte* source)
    {
        *(int*)((nint)text + 16) = 0;
        *(int*)((nint)text + 20) = 0;
        // The two 32-bit fields at offsets 16 and 20 are zeroed first, then abh runs with false
        // and 0 before the new text is copied in.
        abh(text, false, 0u);
        uint length = 0u;
        // An empty source skips the scan and leaves length 0, so abg is still called, with zero
        // characters.
        if (*source != 0)
        {
            sbyte* end = source;
            do
            {
                end++;
            }
            while (*end != 0);
            // For source "abc" the loop stops with end three bytes past source, so length is 3;
            // the terminator is not counted.
            length = (uint)(end - source);
        }
        // abg gets the explicit length, so the text is not re-scanned for its terminator.
        abg(text, source, length);
        return text;
    }

    internal static unsafe void StringReset(NativeBuffer* text)
    {
        // Calls abh with true and 0; StringAssignNarrow uses false for the same call before
        // assigning.
        abh(text, true, 0u);
    }

    internal static unsafe CRuntimeClass* GetRuntimeClassSelf()
    {
        return GetRuntimeClass();
    }

    /// <summary>
    /// Returns whatever abz yields; the page pointer does not affect the result.
    /// </summary>
    internal static unsafe AFX_MSGMAP* GetMessageMap(ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* page)
    {
        return abz();
    }

    internal static unsafe void PropertyPageOnSize(ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* page, uint nType, int cx, int cy)
    {
        // The base window resize runs first, so the page's own layout is updated before the hosted
        // window is sized.
        WndBaseResize((CWnd*)page);
        // The hosted window handle sits at byte offset 236 of the page; it is null until a hosted
        // window has been attached.
        HWND__* hwndWpf = *(HWND__**)((nint)page + 236);
        if (null != hwndWpf)
        {
            // Places the hosted window at the client origin with the new width and height, so it
            // always fills the page; the flag value is passed through as is.
            SetWindowPos(hwndWpf, null, 0, 0, cx, cy, 534u);
        }
    }

    internal static unsafe int PropertyPagePreTranslateMsg(ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* page, tagMSG* pMsg)
    {
        // The dialog-level handler gets first chance; when it reports true the message counts as
        // handled and the property page handler is skipped.
        if (DialogPreTranslate((CDialog*)page, pMsg))
        {
            return 1;
        }
        // Only messages the dialog did not consume reach the property-page base handler, whose int
        // result is returned unchanged.
        return PropertyPagePreTranslate((CPropertyPage*)page, pMsg);
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal static unsafe GcHandleSlotA* AllocGcHandleA(GcHandleSlotA* slot)
    {
        // Allocates a GCHandle with no target and stores its raw pointer at the start of the slot;
        // SetGcHandleTargetA then fills in the object, and FreeGcHandleA must eventually release
        // it.
        IntPtr handle = (IntPtr)GCHandle.Alloc(null);
        *(void**)slot = handle.ToPointer();
        return slot;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeGcHandleA(GcHandleSlotA* slot)
    {
        // Rebuilds the handle from the slot's pointer and frees it, then nulls the slot so any
        // later access sees an empty slot instead of a freed handle.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe GcHandleSlotA* SetGcHandleTargetA(GcHandleSlotA* slot, ConnectProjectsIntegration.Main.PwProjectModel model)
    {
        // Changing Target keeps the same handle value in the slot, so native code holding the slot
        // pointer sees the new model without being updated.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = model;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Main.PwProjectModel GetGcHandleTargetA(GcHandleSlotA* slot)
    {
        // Requires a live handle in the slot; the stored target is cast to PwProjectModel, so an
        // object of another type stored there would throw InvalidCastException.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Main.PwProjectModel)handle.Target;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Main.PwProjectModel GetGcHandleTargetB(GcHandleSlotA* slot)
    {
        // Reads the slot exactly as GetGcHandleTargetA does and returns the same model object.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Main.PwProjectModel)handle.Target;
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal static unsafe GcHandleSlotB* AllocGcHandleB(GcHandleSlotB* slot)
    {
        // Same slot pattern as AllocGcHandleA, for slots that hold a NativeCallbackHolder; pair it
        // with FreeGcHandleB.
        IntPtr handle = (IntPtr)GCHandle.Alloc(null);
        *(void**)slot = handle.ToPointer();
        return slot;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeGcHandleB(GcHandleSlotB* slot)
    {
        // Frees the callback-holder handle and nulls the slot; Set or Get on this slot needs a
        // fresh AllocGcHandleB afterwards.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe GcHandleSlotB* SetGcHandleTargetB(GcHandleSlotB* slot, NativeCallbackHolder holder)
    {
        // Swaps the target while keeping the handle value, so the slot address native code holds
        // stays valid.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = holder;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe NativeCallbackHolder GetGcHandleTargetC(GcHandleSlotB* slot)
    {
        // Casts the stored target to NativeCallbackHolder; GetGcHandleTargetD reads the slot the
        // same way.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (NativeCallbackHolder)handle.Target;
    }

    [SecuritySafeCritical]
    internal static unsafe NativeCallbackHolder GetGcHandleTargetD(GcHandleSlotB* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (NativeCallbackHolder)handle.Target;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeGcHandleC(WpfUiSlot* slot)
    {
        // Frees the handle inside a WpfUiSlot and nulls it; this does not dispose the WPF object,
        // which ReplaceWpfUi handles separately.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Ui.ProjectPropertiesPage.WpfUi GetWpfUiHandle(WpfUiSlot* slot)
    {
        // Returns the property page's WPF UI object, or null when the slot's handle has no target.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Ui.ProjectPropertiesPage.WpfUi)handle.Target;
    }

    internal static unsafe ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* TakeModuleHandle(std.dr* holder)
    {
        // Moves the page pointer out of the holder and nulls the holder, so the caller now owns
        // the page and the holder no longer refers to it.
        ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* page = *(ConnectProjectsIntegration.Main.AdapterProjectPropertyPage**)holder;
        *(void**)holder = null;
        return page;
    }

    /// <summary>
    /// The holder's first field is the WpfUiSlot handle, which is why the cast to WpfUiSlot is
    /// valid.
    /// </summary>
    internal static unsafe void ReplaceWpfUi(msclr.dn* holder, ConnectProjectsIntegration.Ui.ProjectPropertiesPage.WpfUi newUi)
    {
        // Storing the object already held is a no-op; without this check the current UI would be
        // disposed and then stored again in its disposed state.
        if ((object)GetWpfUiHandle((WpfUiSlot*)holder) != (object)newUi)
        {
            // A different UI replaces the old one, so the old one is disposed first; passing null
            // therefore disposes the current UI and leaves the slot empty.
            if ((object)GetWpfUiHandle((WpfUiSlot*)holder) != null)
            {
                IDisposable current = GetWpfUiHandle((WpfUiSlot*)holder);
                if (current != null)
                {
                    current.Dispose();
                }
            }
            // Only the handle's target changes; the handle itself stays allocated, and freeing it
            // is left to FreeGcHandleC.
            SetWpfUiHandle((WpfUiSlot*)holder, newUi);
        }
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe WpfUiSlot* SetWpfUiHandle(WpfUiSlot* slot, ConnectProjectsIntegration.Ui.ProjectPropertiesPage.WpfUi ui)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        // Assigns the new target in place, keeping the handle value; ReplaceWpfUi relies on this
        // after disposing the old UI.
        handle.Target = ui;
        return slot;
    }

    internal static unsafe int DialogCreate(CDialog* dialog, uint templateId, CWnd* parent)
    {
        // Passes the numeric template id as a pointer holding only its low 16 bits; for example id
        // 0x10082 becomes pointer value 0x82, so ids must fit in 16 bits.
        return DialogCreate(dialog, (char*)(ushort)templateId, parent);
    }

    internal static unsafe void EnableWindowFrom(CWnd* window)
    {
        // Reads the native window handle at byte offset 32 of the CWnd and enables it;
        // DisableWindow reads the same field and passes 0.
        EnableWindow(*(HWND__**)((nint)window + 32), 1);
    }

    internal static unsafe void DisableWindow(CWnd* window)
    {
        EnableWindow(*(HWND__**)((nint)window + 32), 0);
    }

    /// <summary>
    /// DoDataExchange, DumpObject, ObjectNoop and ArchiveObject all have empty bodies, so calling
    /// them has no effect.
    /// </summary>
    internal static unsafe void DoDataExchange(CWnd* window, CDataExchange* pDX)
    {
    }

    internal static unsafe void DumpObject(CObject* value, CDumpContext* dc)
    {
    }

    internal static unsafe void ObjectNoop(CObject* value)
    {
    }

    internal static unsafe void ArchiveObject(CObject* value, CArchive* ar)
    {
    }

    internal static unsafe void DeleteBlock(void* block)
    {
        // Forwards to the native delete; the block must have come from @new or AllocBlock.
        delete(block);
    }

    internal static unsafe void* AllocBlock(uint nSize)
    {
        // Forwards the byte count to the native allocator; AllocBlock(0) passes 0 through as is.
        return @new(nSize);
    }

    internal static unsafe uint GetDmsBufferCount(aac.CDmsBuffer* buffer)
    {
        // The raw buffer handle is at offset 4 of the aac.CDmsBuffer, and the signed count from
        // the API is returned as uint.
        return (uint)aaApi_DmsDataBufferGetCount(*(void**)((nint)buffer + 4));
    }

    internal static unsafe void ReleaseDmsBuffer(aac.CDmsBuffer* buffer)
    {
        // Nothing happens when the handle at offset 4 is already null, so calling this twice is
        // harmless.
        void* handle = *(void**)((nint)buffer + 4);
        if (handle != null)
        {
            // The int at offset 8 decides whether the buffer is freed; when it is 0 the handle is
            // only forgotten, not released.
            if (*(int*)((nint)buffer + 8) != 0)
            {
                aaApi_DmsDataBufferFree(handle);
            }
            *(void**)((nint)buffer + 4) = null;
        }
    }

    /// <summary>
    /// Wide-character twin of StringAssignNarrow: the fields at 16 and 20 are zeroed, adw runs with
    /// false, and ads receives the source and its length.
    /// </summary>
    internal static unsafe std.ad* StringAssignWide(std.ad* text, char* source)
    {
        *(int*)((nint)text + 16) = 0;
        *(int*)((nint)text + 20) = 0;
        adw(text, false, 0u);
        uint length = 0u;
        // An empty wide string skips the scan, and ads gets length 0.
        if (*source != '\0')
        {
            char* end = source;
            do
            {
                end++;
            }
            while (*end != '\0');
            // Pointer subtraction on char* counts characters, not bytes; for "ab" length is 2 even
            // though it spans 4 bytes.
            length = (uint)(end - source);
        }
        ads(text, source, length);
        return text;
    }

    internal static unsafe void WideStringReset(std.ad* text)
    {
        // Same call as the first step of StringAssignWide, but with true instead of false.
        adw(text, true, 0u);
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeGcHandleD(LoggingSlot* slot)
    {
        // Frees the logging-provider handle and nulls the slot; GetLoggingProvider must not be
        // called on that slot afterwards.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Main.LoggingUtils.LoggingProvider GetLoggingProvider(LoggingSlot* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        // Casts the stored target to LoggingProvider; an empty target returns null.
        return (ConnectProjectsIntegration.Main.LoggingUtils.LoggingProvider)handle.Target;
    }

    internal static unsafe void RegisterExitCallbackB()
    {
        // Adds aeh to the exit list via _atexit_m, in the same way RegisterExitCallback adds aai.
        _atexit_m(&aeh);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ConnectContextEquals(ConnectProjectsIntegration.Main.PreviewPane.ConnectHomepagePreviewPane.ConnectContext* context, ConnectProjectsIntegration.Main.PreviewPane.ConnectHomepagePreviewPane.ConnectContext* otherContext)
    {
        // Each context starts with a Nullable Guid, which is copied out and compared.
        Nullable<Guid> projectId = *(Nullable<Guid>*)context;
        // Boxing an empty Nullable gives null, so two contexts with no project id compare equal,
        // while a set id never equals an empty one.
        return projectId.Equals((object)*(Nullable<Guid>*)otherContext);
    }

    /// <summary>
    /// Same rule as ReplaceWpfUi, for the preview-pane UI: an identical object is left alone, a
    /// different one disposes the old non-null UI before storing the new one.
    /// </summary>
    internal static unsafe void SetPreviewPaneWpfUi(msclr.fi* holder, ConnectProjectsIntegration.Ui.ProjectPreviewPane.WpfUi newUi)
    {
        if ((object)GetPreviewPaneWpfUi((PreviewPaneSlot*)holder) != (object)newUi)
        {
            if ((object)GetPreviewPaneWpfUi((PreviewPaneSlot*)holder) != null)
            {
                IDisposable current = GetPreviewPaneWpfUi((PreviewPaneSlot*)holder);
                if (current != null)
                {
                    current.Dispose();
                }
            }
            SetPreviewPaneHandle((PreviewPaneSlot*)holder, newUi);
        }
    }

    internal static unsafe void DeleteStdBuffer(std.fj* buffer)
    {
        // The data pointer sits at the start of the buffer structure; a null pointer means nothing
        // was allocated and delete is skipped.
        void* data = *(void**)buffer;
        if (data != null)
        {
            delete(data);
        }
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeGcHandleE(PreviewPaneSlot* slot)
    {
        // Frees the preview-pane handle and nulls the slot; SetPreviewPaneWpfUi cannot be used on
        // that slot until a new handle is allocated.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe PreviewPaneSlot* SetPreviewPaneHandle(PreviewPaneSlot* slot, ConnectProjectsIntegration.Ui.ProjectPreviewPane.WpfUi ui)
    {
        // Replaces the preview-pane UI in the existing handle; the caller is expected to have
        // disposed the old UI first.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = ui;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Ui.ProjectPreviewPane.WpfUi GetPreviewPaneWpfUi(PreviewPaneSlot* slot)
    {
        // Returns the stored preview-pane UI, or null when the handle has no target.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Ui.ProjectPreviewPane.WpfUi)handle.Target;
    }

    internal static unsafe void DatasourceSwitchRestore(aac.CDatasourceSwitch* datasourceSwitch)
    {
        // The datasource to restore is at offset 4 and the one that was switched to is at offset
        // 0.
        void* previous = *(void**)((nint)datasourceSwitch + 4);
        // When both are the same handle no activation call is made; the fields are still cleared
        // afterwards.
        if (previous != *(void**)datasourceSwitch)
        {
            // Makes the saved datasource active again; its return value is not checked.
            aaApi_ActivateDatasourceByHandle(previous);
        }
        *(void**)datasourceSwitch = null;
        *(void**)((nint)datasourceSwitch + 4) = null;
        *(int*)((nint)datasourceSwitch + 8) = 0;
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal static unsafe AssociationSlot* AllocGcHandleC(AssociationSlot* slot)
    {
        // Empty handle for an AssociationSlot; SetAssociationChoice fills it and FreeGcHandleF
        // releases it.
        IntPtr handle = (IntPtr)GCHandle.Alloc(null);
        *(void**)slot = handle.ToPointer();
        return slot;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeGcHandleF(AssociationSlot* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        // Releases the association-choice handle and nulls the slot.
        handle.Free();
        *(void**)slot = null;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe AssociationSlot* SetAssociationChoice(AssociationSlot* slot, ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.AssociationChoice choice)
    {
        // Stores the choice as the handle's target; AssociationChoice is boxed if it is a value
        // type.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = choice;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.AssociationChoice GetAssociationChoice(AssociationSlot* slot)
    {
        // Unboxing cast of the stored target; an empty target would throw for a value type.
        // GetAssociationChoiceB reads the slot the same way.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.AssociationChoice)handle.Target;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.AssociationChoice GetAssociationChoiceB(AssociationSlot* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.AssociationChoice)handle.Target;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeGcHandleG(WizardSlot* slot)
    {
        // Frees the wizard UI handle and nulls the slot without disposing the UI itself.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecuritySafeCritical]
    internal static unsafe ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.WpfUi GetWizardWpfUi(WizardSlot* slot)
    {
        // Returns the wizard control's WPF UI held in the slot, or null when the handle has no
        // target.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.WpfUi)handle.Target;
    }

    /// <summary>
    /// Same replace-and-dispose rule as ReplaceWpfUi, applied to the wizard UI slot that starts the
    /// holder.
    /// </summary>
    internal static unsafe void SetWizardWpfUi(msclr.ft* holder, ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.WpfUi newUi)
    {
        if ((object)GetWizardWpfUi((WizardSlot*)holder) != (object)newUi)
        {
            if ((object)GetWizardWpfUi((WizardSlot*)holder) != null)
            {
                IDisposable current = GetWizardWpfUi((WizardSlot*)holder);
                if (current != null)
                {
                    current.Dispose();
                }
            }
            SetWizardWpfUiHandle((WizardSlot*)holder, newUi);
        }
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe WizardSlot* SetWizardWpfUiHandle(WizardSlot* slot, ConnectProjectsIntegration.Ui.WizardProjectAssociationControl.WpfUi ui)
    {
        // Retargets the wizard slot's handle in place; SetWizardWpfUi calls it after disposing any
        // previous UI.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = ui;
        return slot;
    }

    internal static unsafe Guid GuidToSystemGuid(_GUID* guid)
    {
        // Reads the native GUID as a uint at 0, two ushorts at 4 and 6, and single bytes 8 through
        // 15, matching the field order of this Guid constructor, so the value carries over
        // unchanged.
        return new Guid(*(uint*)guid, *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
    }

    internal static unsafe int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
    {
        byte* left = (byte*)rguid1;
        byte* right = (byte*)rguid2;
        // Compares all 16 bytes in order and stops at the first mismatch, returning 1 only when
        // every byte matches.
        for (int index = 0; index < 16; index++)
        {
            if (left[index] != right[index])
            {
                return 0;
            }
        }
        return 1;
    }

    internal static int GetVersionCode()
    {
        // Returns a fixed constant; nothing here computes it.
        return 2546;
    }

    /// <summary>
    /// The four ReleaseH* wrappers only cast their argument and forward it to ReleaseHiBuffer or
    /// ReleaseHmBuffer.
    /// </summary>
    internal static unsafe void ReleaseHiA(std.hb* buffer)
    {
        ReleaseHiBuffer((std.hi*)buffer);
    }

    internal static unsafe void ReleaseHmA(std.hc* buffer)
    {
        ReleaseHmBuffer((std.hm*)buffer);
    }

    internal static unsafe void ReleaseHiB(std.hd* buffer)
    {
        ReleaseHiBuffer((std.hi*)buffer);
    }

    internal static unsafe void ReleaseHmB(std.he* buffer)
    {
        ReleaseHmBuffer((std.hm*)buffer);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool LessThanPointer(std.hf* comparer, HWND__** left, HWND__** right)
    {
        // Orders window handles by numeric address as unsigned values, giving a strict ordering;
        // the comparer argument is not consulted.
        return (nuint)(*left) < (nuint)(*right);
    }

    internal static unsafe std.hg* ReturnSelfHg(std.hg* value)
    {
        return value;
    }

    internal static unsafe void DeallocateHh(std.hj* allocator, std.hh* _Ptr, uint _Count)
    {
        // Frees the whole array with one delete; the count argument plays no part.
        delete((void*)_Ptr);
    }

    internal static unsafe std.hk* ReturnSelfHk(std.hk* value)
    {
        return value;
    }

    internal static unsafe void DeallocateHl(std.hn* allocator, std.hl* _Ptr, uint _Count)
    {
        delete((void*)_Ptr);
    }

    internal static unsafe std.ho* ReturnSelfHo(std.ho* value)
    {
        return value;
    }

    internal static unsafe std.gz* ReturnSelfGz(std.gz* _Val)
    {
        return _Val;
    }

    internal static unsafe std.hj* ReturnSelfHj(std.hj* value)
    {
        return value;
    }

    internal static unsafe std.hn* ReturnSelfHn(std.hn* value)
    {
        return value;
    }

    internal static unsafe std.hp* ReturnSelfHp(std.hp* value)
    {
        return value;
    }

    internal static unsafe void DeallocateHpPtr(std.hp* allocator, HWND__** _Ptr, uint _Count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Returns null for a count of 0 without allocating, which is not treated as an error.
    /// </summary>
    internal static unsafe HWND__** AllocateHpArray(std.hp* allocator, uint _Count)
    {
        void* result = null;
        if (_Count != 0u)
        {
            // 1073741823 is the largest count whose byte size (count times 4) fits in 32 bits; for
            // example 0x40000000 times 4 would wrap to 0.
            if (1073741823u >= _Count)
            {
                result = @new(_Count << 2);
            }
            if (result == null)
            {
                // A count over the limit or a failed allocation both leave result null and end
                // here; the null return follows only if ThrowBadAlloc comes back.
                ThrowBadAlloc();
                return null;
            }
        }
        return (HWND__**)result;
    }

    internal static unsafe uint MaxSizeHp(std.hp* allocator)
    {
        // Same limit AllocateHpArray enforces, so a container sized within it never trips
        // ThrowBadAlloc for overflow.
        return 1073741823u;
    }

    internal static unsafe std.hh* AllocateHhArray(std.hj* allocator, uint _Count)
    {
        void* result = null;
        if (_Count != 0u)
        {
            // Elements here are 32 bytes; 134217727 times 32 is 4294967264, the largest multiple
            // that stays within a 32-bit uint.
            if (134217727u >= _Count)
            {
                result = @new(_Count * 32u);
            }
            if (result == null)
            {
                ThrowBadAlloc();
                return null;
            }
        }
        return (std.hh*)result;
    }

    internal static unsafe std.hl* AllocateHlArray(std.hn* allocator, uint _Count)
    {
        void* result = null;
        if (_Count != 0u)
        {
            // Elements here are 24 bytes; 178956970 times 24 is 4294967280, while one more element
            // would overflow the byte count.
            if (178956970u >= _Count)
            {
                result = @new(_Count * 24u);
            }
            if (result == null)
            {
                ThrowBadAlloc();
                return null;
            }
        }
        return (std.hl*)result;
    }

    /// <summary>
    /// Builds a pair in place: the handle at offset 0 and the int at offset 4, both copied from the
    /// pointed-to values.
    /// </summary>
    internal static unsafe std.gz* InitGzPair(std.gz* pair, HWND__** _Val1, int* _Val2)
    {
        *(HWND__**)pair = *_Val1;
        *(int*)((nint)pair + 4) = *_Val2;
        return pair;
    }

    internal static unsafe std.gw* InitGwPair(std.gw* pair, HWND__** _Val1, std.gv* _Val2)
    {
        *(HWND__**)pair = *_Val1;
        // The second member is assigned with AssignGv, a copy that leaves the source intact,
        // unlike the move used in CopyGwGuarded.
        AssignGv((std.gv*)((nint)pair + 4), _Val2);
        return pair;
    }

    internal static unsafe void SwapSbyte(sbyte* _Left, sbyte* _Right)
    {
        // Exchanges two single bytes through a temporary.
        sbyte b = *_Left;
        *_Left = *_Right;
        *_Right = b;
    }

    internal static unsafe std.gw* ReturnSelfGw(std.gw* _Val)
    {
        return _Val;
    }

    internal static unsafe void ReleaseGwPtr(std.hj* allocator, std.gw* _Ptr)
    {
        // Releases the pointed-to std.gw value through BasicStringRelease; the allocator argument
        // is not used.
        BasicStringRelease(_Ptr);
    }

    internal static unsafe std.gz* ReturnArgGz(std.gz* _Arg)
    {
        return _Arg;
    }

    internal static unsafe std.gz* ReturnValGz(std.gz* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// ReleaseHnGz, ReleaseHjHh, ReleaseHnHl and ClearHpRange have empty bodies, so the elements
    /// they receive are left as they are.
    /// </summary>
    internal static unsafe void ReleaseHnGz(std.hn* allocator, std.gz* _Ptr)
    {
    }

    internal static unsafe HWND__** ReturnValPtr(HWND__** _Val)
    {
        return _Val;
    }

    internal static unsafe void CopyHpRangeGuarded(std.hp* allocator, HWND__** _Ptr, HWND__** val)
    {
        // Keeps the original pointer so the failure path can pass it to the placement delete.
        HWND__** ptr = _Ptr;
        bool constructed = false;
        try
        {
            // A null destination skips the copy but still counts as success.
            if (null != _Ptr)
            {
                *_Ptr = *val;
            }
            constructed = true;
        }
        finally
        {
            // Only reached with constructed false if the copy threw; the placement delete called
            // there has an empty body, so nothing is freed.
            if (!constructed)
            {
                delete((void*)ptr, (void*)_Ptr);
            }
        }
    }

    internal static unsafe void CopyHpRange(std.hp* allocator, HWND__** _Ptr, HWND__** val)
    {
        // Unguarded form of CopyHpRangeGuarded: copies one handle into place when the destination
        // is non-null.
        if (null != _Ptr)
        {
            *_Ptr = *val;
        }
    }

    internal static unsafe std.hh** ReturnValHh(std.hh** _Val)
    {
        return _Val;
    }

    internal static unsafe void ReleaseHjHh(std.hj* allocator, std.hh** _Ptr)
    {
    }

    internal static unsafe std.hl** ReturnValHl(std.hl** _Val)
    {
        return _Val;
    }

    internal static unsafe void ReleaseHnHl(std.hn* allocator, std.hl** _Ptr)
    {
    }

    internal static unsafe void ClearHpRange(HWND__** _First, HWND__** _Last, std.hp* _Al)
    {
    }

    /// <summary>
    /// Same guarded single-element copy, for pointers to std.hh; CopyHlGuarded below does the same
    /// for std.hl pointers.
    /// </summary>
    internal static unsafe void CopyHhGuarded(std.hj* allocator, std.hh** _Ptr, std.hh** val)
    {
        std.hh** ptr = _Ptr;
        bool constructed = false;
        try
        {
            if (null != _Ptr)
            {
                *_Ptr = *val;
            }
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

    internal static unsafe void CopyHlGuarded(std.hn* allocator, std.hl** _Ptr, std.hl** val)
    {
        std.hl** ptr = _Ptr;
        bool constructed = false;
        try
        {
            if (null != _Ptr)
            {
                *_Ptr = *val;
            }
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

    internal static unsafe std.gv* ReturnArgGv(std.gv* _Arg)
    {
        return _Arg;
    }

    internal static unsafe std.gw* ReturnArgGw(std.gw* _Arg)
    {
        return _Arg;
    }

    internal static unsafe HWND__** MoveRange(HWND__** _First, HWND__** _Last, HWND__** _Dest, std.hp* _Al)
    {
        // Byte count is the element count times 4; for 3 handles that is 12 bytes.
        uint size = (uint)((_Last - _First) * 4);
        // Returns the destination advanced by the copied count, so for 3 handles the result is
        // _Dest + 3, one past the last written element.
        return (HWND__**)((byte*)memmove((void*)_Dest, (void*)_First, size) + size);
    }

    internal static unsafe uint MaxSizeHn(std.hn* allocator)
    {
        // Matches the 24-byte element limit used in AllocateHlArray.
        return 178956970u;
    }

    /// <summary>
    /// Guarded in-place copy of a handle-plus-value pair, with the same failure handling as
    /// CopyHpRangeGuarded.
    /// </summary>
    internal static unsafe void CopyGwGuarded(std.hj* allocator, std.gw* _Ptr, std.gw* val)
    {
        std.gw* ptr = _Ptr;
        bool constructed = false;
        try
        {
            if (null != _Ptr)
            {
                *(HWND__**)_Ptr = *(HWND__**)val;
                // The value part at offset 4 is move-assigned, so the source pair's value is moved
                // from and must not be relied on afterwards.
                MoveAssignGv((std.gv*)((nint)_Ptr + 4), (std.gv*)((nint)val + 4));
            }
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

    internal static unsafe uint MaxSizeHj(std.hj* allocator)
    {
        // Matches the 32-byte element limit used in AllocateHhArray.
        return 134217727u;
    }

    /// <summary>
    /// Copies both fields of the handle-and-int pair at offsets 0 and 4 when the destination is
    /// non-null.
    /// </summary>
    internal static unsafe void CopyGzGuarded(std.hn* allocator, std.gz* _Ptr, std.gz* val)
    {
        std.gz* ptr = _Ptr;
        bool constructed = false;
        try
        {
            if (null != _Ptr)
            {
                *(HWND__**)_Ptr = *(HWND__**)val;
                *(int*)((nint)_Ptr + 4) = *(int*)((nint)val + 4);
            }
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

    internal static unsafe std.hp* ReturnSecondHp(std.hp* allocator, std.hp* other)
    {
        // Returns the second allocator and ignores the first.
        return other;
    }

    internal static unsafe HWND__** CopyRangeGu(std.gu _First, std.gu _Last, HWND__** _Dest, std.hp* _Al)
    {
        // Both iterators are turned into raw element pointers before the length is computed.
        HWND__** end = GetGuBegin(_Last);
        HWND__** begin = GetGuBegin(_First);
        // Same 4-bytes-per-handle rule as MoveRange; the return value again points one past the
        // last copied element.
        uint size = (uint)((end - begin) * 4);
        return (HWND__**)((byte*)memmove((void*)_Dest, (void*)begin, size) + size);
    }

    internal static unsafe void NoOpIterator(std._Iterator_base0* iterator, void* A_0)
    {
    }

    internal static unsafe HWND__* GetWndHandle(CWnd* window)
    {
        // Returns null for a null CWnd instead of reading offset 32 through it.
        return null != window ? *(HWND__**)((nint)window + 32) : null;
    }

    internal static unsafe HINSTANCE__* AfxGetInstanceHandle()
    {
        // The instance handle is the pointer at offset 8 of the current module state.
        return *(HINSTANCE__**)((nint)AfxGetModuleState() + 8);
    }

    internal static unsafe System.Windows.Controls.UserControl GetWpfHostControl(ConnectProjectsIntegration.Main.WpfInteropUtils.WpfHostControl* host)
    {
        // The host's UserControl handle slot sits at byte offset 128 of the native host object.
        return GetUserControl((HostControlSlot*)((nint)host + 128));
    }

    internal static unsafe int PreTranslateHwndMessage(ConnectProjectsIntegration.Main.WpfInteropUtils.WpfHostControl.CHwndSourceWrapper* wrapper, tagMSG* pMsg)
    {
        // The wrapper holds a pointer to its host at offset 116, and the host keeps its HwndSource
        // slot at offset 124.
        byte* host = *(byte**)((nint)wrapper + 116);
        // WPF keyboard handling runs first, so keys it consumes never reach the native window.
        if (ConnectProjectsIntegration.Main.WpfInteropUtils.HwndSourceExtensions.HandleKeyboardInput(GetHwndSource((HwndSourceSlot*)(host + 124)), pMsg))
        {
            return 1;
        }
        // Messages the HwndSource did not take go to the base CWnd pre-translation.
        return WndPreTranslateMessage((CWnd*)wrapper, pMsg);
    }

    /// <summary>
    /// Same replace-and-dispose rule as ReplaceWpfUi, for the HwndSource stored at the start of the
    /// holder.
    /// </summary>
    internal static unsafe void SetHwndSourceWrapper(msclr.hw* holder, System.Windows.Interop.HwndSource newSource)
    {
        if ((object)GetHwndSource((HwndSourceSlot*)holder) != (object)newSource)
        {
            if ((object)GetHwndSource((HwndSourceSlot*)holder) != null)
            {
                IDisposable current = GetHwndSource((HwndSourceSlot*)holder);
                if (current != null)
                {
                    current.Dispose();
                }
            }
            SetHwndSourceHandle((HwndSourceSlot*)holder, newSource);
        }
    }

    [DebuggerStepThrough]
    [SecuritySafeCritical]
    internal static unsafe HostControlSlot* AllocGcHandleH(HostControlSlot* slot)
    {
        // Empty handle for a host control slot; SetUserControlHandle fills it, GetUserControl
        // reads it, and FreeGcHandleH releases it.
        IntPtr handle = (IntPtr)GCHandle.Alloc(null);
        *(void**)slot = handle.ToPointer();
        return slot;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeGcHandleH(HostControlSlot* slot)
    {
        // Frees the UserControl handle and nulls the slot.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe HostControlSlot* SetUserControlHandle(HostControlSlot* slot, System.Windows.Controls.UserControl control)
    {
        // Stores the control in the existing handle without disposing anything.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = control;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe System.Windows.Controls.UserControl GetUserControl(HostControlSlot* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (System.Windows.Controls.UserControl)handle.Target;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeGcHandleI(HwndSourceSlot* slot)
    {
        // Frees the HwndSource handle without disposing the source; SetHwndSourceWrapper is what
        // disposes a replaced source.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Free();
        *(void**)slot = null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe HwndSourceSlot* SetHwndSourceHandle(HwndSourceSlot* slot, System.Windows.Interop.HwndSource source)
    {
        // Retargets the HwndSource handle in place; PreTranslateHwndMessage reads this slot for
        // keyboard handling.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = source;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe System.Windows.Interop.HwndSource GetHwndSource(HwndSourceSlot* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (System.Windows.Interop.HwndSource)handle.Target;
    }

    internal static unsafe int SendMessage(HWND__* hWnd, uint Msg, uint wParam, int lParam)
    {
        // Sends the message through the wide-character form of the API and returns its result
        // unchanged.
        return SendMessageW(hWnd, Msg, wParam, lParam);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsNativeDllMainActive()
    {
        int num;
        // The all-ones value means no reason has been recorded; that case returns true
        // immediately.
        if (System.UInt32.MaxValue == __native_dllmain_reason)
        {
            num = 0;
        }
        else
        {
            num = 1;
        }
        if (0 == (byte)num)
        {
            return true;
        }
        int num2;
        // Otherwise the result is false only for reasons 1 and 0, the standard process attach and
        // detach codes; for example reason 2 returns true.
        if (1 != __native_dllmain_reason && 0 != __native_dllmain_reason)
        {
            num2 = 1;
        }
        else
        {
            num2 = 0;
        }
        return num2 != 0;
    }

    internal static void ThrowNestedLoadError(System.Exception innerException, System.Exception nestedException)
    {
        // Keeps both failures: the first exception that stopped loading and the one raised while
        // cleaning up after it.
        throw new b.ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
    }

    internal static void FatalModuleLoadingError(string errorMessage)
    {
        // Throws b.ModuleLoadException with only the message and no inner exception.
        throw new b.ModuleLoadException(errorMessage);
    }

    internal static void WrappedFatalModuleLoadingError(string errorMessage, System.Exception innerException)
    {
        // Wraps the original failure so its stack and type survive in InnerException.
        throw new b.ModuleLoadException(errorMessage, innerException);
    }

    internal static void RegisterUninitializer(System.EventHandler handler)
    {
        // The handler is added to b.ModuleUninitializer, which RegisterUnloadEvents uses to hook
        // OnAppDomainUnload.
        b.ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
    }

    [SecuritySafeCritical]
    internal static unsafe Guid GuidFromNative(_GUID* guid)
    {
        // Same field-by-field conversion as GuidToSystemGuid, so both give identical Guid values
        // for the same bytes.
        return new Guid(*(uint*)guid, *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
    }

    [SecuritySafeCritical]
    internal static unsafe int KeepAliveCookie(void* cookie)
    {
        // Calls GC.KeepAlive on a constant and returns 0; the result does not depend on the
        // cookie.
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    [SecuritySafeCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool ShouldRunStartup()
    {
        // yd and yf are the flags ExitCallbackCleanup clears, and it also resets the native state
        // to uninitialized, so after cleanup this check can pass again.
        return (aje() && !yd) || (ajf() && !yf && __native_startup_state == __enative_startup_state.__uninitialized);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsStartupComplete()
    {
        // Returns the ye flag as is.
        return ye;
    }

    /// <summary>
    /// Each Reset method zeroes one field only, so a full reset needs every one of them called.
    /// </summary>
    internal static void ResetUnloadCount()
    {
        UnloadEventsRegistered = 0;
    }

    internal static void ResetShutdownFlag()
    {
        ShutdownStarted = 0;
    }

    internal static void ResetInitFlag()
    {
        InitializedFlag = false;
    }

    internal static void ResetStartupState()
    {
        StartupState = b.Progress.State.Zero;
    }

    internal static void ResetUnloadState()
    {
        UnloadState = b.Progress.State.Zero;
    }

    internal static void ResetRegistrationState()
    {
        RegistrationState = b.Progress.State.Zero;
    }

    internal static void ResetInitState()
    {
        InitState = b.Progress.State.Zero;
    }

    [SecurityCritical]
    internal static unsafe void InitAppDomainFailure(b.LanguageSupport* support)
    {
        // The message is set before aji runs, so if aji throws, LoadModuleSafely reports this
        // app-domain text.
        SetLoadErrorMessage((LanguageSupportBuffer*)support, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        aji();
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void RegisterUnloadEvents(b.LanguageSupport* support)
    {
        // The phase message is recorded before registering, so a failure while adding the handler
        // is reported as an unload-registration failure.
        SetLoadErrorMessage((LanguageSupportBuffer*)support, "The C++ module failed to load during registration for the unload events.\n");
        // OnAppDomainUnload is hooked through RegisterUninitializer, so it runs when that
        // uninitializer fires.
        RegisterUninitializer(new System.EventHandler(OnAppDomainUnload));
    }

    [SecurityCritical]
    internal static void RunAppExitCallback()
    {
        // Runs _app_exit_callback; both unload paths call this after decrementing yg.
        _app_exit_callback();
    }

    [SecurityCritical]
    internal static unsafe int ExitCallbackCleanup(void* cookie)
    {
        // Runs _exit_callback first, then clears yd.
        _exit_callback();
        yd = false;
        // Only when yj is set does it call _cexit, mark native start-up uninitialized and clear
        // yj.
        if (yj)
        {
            _cexit();
            __native_startup_state = __enative_startup_state.__uninitialized;
            yj = false;
        }
        // yf is cleared on every call, whether or not yj was set.
        yf = false;
        return 0;
    }

    [SecurityCritical]
    [PrePrepareMethod]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    internal static void OnAppDomainUnload(object source, System.EventArgs arguments)
    {
        // Proceeds only when unload events are registered and this is the first call to flip
        // ShutdownStarted from 0 to 1; later calls return at once.
        if (UnloadEventsRegistered != 0 && Interlocked.Exchange(ref ShutdownStarted, 1) == 0)
        {
            // yg is incremented once per load in LoadModuleSafely; the decrement that brings it to
            // 0 marks the final unload.
            bool lastUnload = Interlocked.Decrement(ref yg) == 0;
            RunAppExitCallback();
            if (lastUnload)
            {
                // ajz runs only for that final decrement, after the exit callback.
                ajz();
            }
        }
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void ModuleLoadFailureCleanup(b.LanguageSupport* support, System.Exception innerException)
    {
        // Undoes the yg increment made by LoadModuleSafely after a failed load, following the same
        // steps as OnAppDomainUnload but without the ShutdownStarted guard.
        try
        {
            bool lastUnload = Interlocked.Decrement(ref yg) == 0;
            RunAppExitCallback();
            if (lastUnload)
            {
                ajz();
            }
        }
        catch (System.Exception nestedException)
        {
            // A second failure during this cleanup is rethrown together with the original
            // exception rather than replacing it.
            ThrowNestedLoadError(innerException, nestedException);
        }
    }

    [SecurityCritical]
    internal static unsafe b.LanguageSupport* AllocLanguageSupport(b.LanguageSupport* support)
    {
        // Gives the support structure its handle for the load-error message; it must be called
        // before LoadModuleSafely stores any message.
        AllocGcHandleJ((LanguageSupportBuffer*)support);
        return support;
    }

    [SecurityCritical]
    internal static unsafe void FreeLanguageSupport(b.LanguageSupport* support)
    {
        // Releases the message handle; afterwards GetLoadErrorMessage cannot be used on this
        // structure.
        FreeGcHandleJ((LanguageSupportBuffer*)support);
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void LoadModuleSafely(b.LanguageSupport* support)
    {
        // Records whether yg was incremented, so cleanup after a failure undoes only an increment
        // that actually happened.
        bool flag = false;
        // Prepares a constrained execution region so the finally block below is prepared ahead of
        // time.
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            // Each later stage overwrites this message, so the error thrown on failure names the
            // last stage that began.
            SetLoadErrorMessage((LanguageSupportBuffer*)support, "The C++ module failed to load.\n");
            RuntimeHelpers.PrepareConstrainedRegions();
            // The empty try puts the increment in a finally block, so the increment and setting
            // flag are not split by an asynchronous interruption.
            try
            {
            }
            finally
            {
                Interlocked.Increment(ref yg);
                flag = true;
            }
            // ajw receives the support structure; it can replace the error message, as
            // InitAppDomainFailure and RegisterUnloadEvents do.
            ajw(support);
        }
        catch (System.Exception ex)
        {
            // Without the flag check a failure before the increment would wrongly decrement yg.
            if (flag)
            {
                ModuleLoadFailureCleanup(support, ex);
            }
            // Always rethrows as b.ModuleLoadException using the last recorded phase message, so a
            // load failure is never swallowed here.
            WrappedFatalModuleLoadingError(GetLoadErrorMessage((LanguageSupportBuffer*)support), ex);
        }
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal static unsafe LanguageSupportBuffer* AllocGcHandleJ(LanguageSupportBuffer* slot)
    {
        // Empty handle for the load-error message; the pointer goes into the first field of the
        // support buffer.
        IntPtr handle = (IntPtr)GCHandle.Alloc(null);
        *(void**)slot = handle.ToPointer();
        return slot;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeGcHandleJ(LanguageSupportBuffer* slot)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        // Releases the message handle and nulls the buffer's first field.
        handle.Free();
        *(void**)slot = null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe LanguageSupportBuffer* SetLoadErrorMessage(LanguageSupportBuffer* slot, string message)
    {
        // Replaces the stored message string in place; each load phase calls this before it
        // starts.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        handle.Target = message;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe string GetLoadErrorMessage(LanguageSupportBuffer* slot)
    {
        // Returns the last stored message, or null if none was set.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)slot);
        return (string)handle.Target;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe ValueType GetStoredValue()
    {
        // A null cookie means no handle is recorded, and null is returned.
        if (GcHandleCookie != null)
        {
            // The GCHandle struct is boxed as ValueType on return.
            return GCHandle.FromIntPtr(new IntPtr(GcHandleCookie));
        }
        return null;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void SetStoredValue(object value)
    {
        // Clears the cookie first, then passes the value to akl.
        GcHandleCookie = null;
        akl(value);
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool HasStoredValue()
    {
        // Asks akm for the current object; the lock and the reference count both depend on it
        // being non-null.
        return akm() != null;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void IncrementLockCount()
    {
        // When no object exists yet, a new one is created and the count restarts from 0, so a
        // stale count is not carried over.
        if (!HasStoredValue())
        {
            SetStoredValue(new object());
            ReferenceCount = 0;
        }
        // Every call adds one, so after the first call on an empty state the count is 1.
        ReferenceCount++;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void DecrementLockCount()
    {
        // Each decrement should match an earlier increment; when the count reaches 0, akn is
        // called.
        ReferenceCount--;
        if (ReferenceCount == 0)
        {
            akn();
        }
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void EnterLock()
    {
        // Locks on the object akm returns; it must be non-null, which TryEnterLock checks first.
        Monitor.Enter(akm());
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void ExitLock()
    {
        // Must follow a matching EnterLock on the same thread, since Monitor.Exit needs the lock
        // to be held.
        Monitor.Exit(akm());
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryEnterLock()
    {
        bool entered = false;
        // With no lock object present, nothing is locked and false is returned; _atexit_helper
        // then gives up and returns -1.
        if (HasStoredValue())
        {
            EnterLock();
            entered = true;
        }
        return entered;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryExitLock()
    {
        bool exited = false;
        if (HasStoredValue())
        {
            // Only exits when the lock object exists, mirroring TryEnterLock so enter and exit
            // stay paired.
            ExitLock();
            exited = true;
        }
        return exited;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool AcquireOnce()
    {
        // Increments first, creating the lock object if needed, then reports whether an object is
        // now present.
        IncrementLockCount();
        return HasStoredValue();
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void ReleaseOnce()
    {
        // Undoes one AcquireOnce.
        DecrementLockCount();
    }

    /// <summary>
    /// Appends a function pointer to an exit list given by its capacity field and its encoded begin
    /// and end pointers. It returns 0 on success and -1 on failure.
    /// </summary>
    [SecurityCritical]
    internal static unsafe int _atexit_helper(delegate*<void> func, uint* __pexit_list_size, delegate*<void>** __ponexitend_e, delegate*<void>** __ponexitbegin_e)
    {
        delegate*<void> registered = null;
        // A null function is rejected before any lock is taken.
        if (func == null)
        {
            return -1;
        }
        // With no lock object the list cannot be changed and the call falls through to -1.
        if (TryEnterLock())
        {
            try
            {
                try
                {
                    // Both ends are stored encoded, so they are decoded before any arithmetic.
                    delegate*<void>* begin = (delegate*<void>*)DecodePointer(*__ponexitbegin_e);
                    delegate*<void>* end = (delegate*<void>*)DecodePointer(*__ponexitend_e);
                    // The used size is measured in bytes; shifting right by 2 turns it into a
                    // count of 4-byte entries.
                    int usedBytes = (int)((byte*)end - (byte*)begin);
                    // Grows when used entries reach capacity: with capacity 32 and 31 used, 31 <
                    // 31 is false, so the 32nd slot is written directly; with 32 used, 31 < 32
                    // triggers growth.
                    if ((*__pexit_list_size - 1) < ((uint)usedBytes >> 2))
                    {
                        try
                        {
                            // Current size in bytes, at 4 bytes per entry.
                            uint currentBytes = *__pexit_list_size * 4;
                            // Growth doubles the block until it is 2048 bytes; from there it grows
                            // by a fixed 2048 bytes.
                            uint growBytes = currentBytes < 2048u ? currentBytes : 2048u;
                            // The block is reallocated to current plus growth; for 32 entries that
                            // is 128 + 128 = 256 bytes.
                            IntPtr grown = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(currentBytes + growBytes)));
                            // The end is rebuilt from the new base plus the old used byte count,
                            // since the block may have moved.
                            end = (delegate*<void>*)((byte*)grown.ToPointer() + usedBytes);
                            begin = (delegate*<void>*)grown.ToPointer();
                            uint currentSize = *__pexit_list_size;
                            // Capacity grows by the same amount in entries, capped at 512: 32
                            // becomes 64, 64 becomes 128, and 512 becomes 1024, and after that
                            // each step adds 512.
                            uint growSize = 512u < currentSize ? 512u : currentSize;
                            *__pexit_list_size = currentSize + growSize;
                        }
                        catch (OutOfMemoryException)
                        {
                            // If the larger growth fails, a minimal one of 16 bytes (four entries)
                            // is tried; if that also fails, the outer catch leaves the list
                            // unchanged.
                            IntPtr grown = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(*__pexit_list_size * 4 + 16)));
                            end = (delegate*<void>*)((byte*)grown.ToPointer() + usedBytes);
                            begin = (delegate*<void>*)grown.ToPointer();
                            *__pexit_list_size = *__pexit_list_size + 4;
                        }
                    }
                    *end = func;
                    // Advances past the new entry so the next append writes the following slot.
                    end++;
                    // Set only after the write, so a failure before this point leaves the call
                    // returning -1.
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
                // The lock is released on every path, including an OutOfMemoryException swallowed
                // by the inner catch.
                TryExitLock();
            }
            // Success is reported only when the entry was written and the pointers re-encoded.
            if (registered != null)
            {
                return 0;
            }
        }
        // Reached for a missing lock object or a failed allocation; the caller gets -1 in either
        // case.
        return -1;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe int _initatexit_m()
    {
        int result = 0;
        // Takes one lock reference; when no lock object is available it allocates nothing and
        // returns 0.
        if (AcquireOnce())
        {
            // Starts with 128 bytes, room for 32 four-byte entries, matching the capacity of 32
            // set just below.
            IntPtr block = Marshal.AllocHGlobal(128);
            yo = (delegate*<void>*)EncodePointer(block.ToPointer());
            yp = yo;
            yn = 32u;
            // 1 marks that the list was set up; _atexit_helper depends on begin and end being
            // encoded as they are here.
            result = 1;
        }
        return result;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe int _initatexit_app_domain()
    {
        // Sets up the app-domain list the same way: 128 bytes, 32 entries, with begin and end both
        // encoded at the block start, which means empty.
        if (AcquireOnce())
        {
            IntPtr block = Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)EncodePointer(block.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32u;
        }
        // Returns 1 even when AcquireOnce fails and no list is allocated.
        return 1;
    }

    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        // Resolves through the module that contains b.ThisModule, so tokens are looked up in that
        // module's metadata.
        return typeof(b.ThisModule).Module.ModuleHandle;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe delegate*<void*> ResolveMethodPointer(delegate*<void*> methodToken)
    {
        ModuleHandle module = GetThisModuleHandle();
        // The incoming pointer value is treated as a metadata token, not called; it is resolved to
        // a method handle and then to its native entry address.
        RuntimeMethodHandle method = module.ResolveMethodHandle((int)methodToken);
        IntPtr pointer = method.GetFunctionPointer();
        return (delegate*<void*>)pointer.ToPointer();
    }

    /// <summary>
    /// Records whether this is a module DLL at offset 0 and the instance handle at offset 4, then
    /// runs the internal DllMain with reason 1 only for a DLL.
    /// </summary>
    internal static unsafe PostDllMain* CreatePostDllMain(PostDllMain* p)
    {
        *(int*)p = 0;
        *(int*)p = AfxIsModuleDll();
        HINSTANCE__* ptr = AfxGetInstanceHandleHelper();
        *(HINSTANCE__**)((nint)p + 4) = ptr;
        // The flag stored here is checked again by DisposePostDllMain, so the reason 0 call
        // happens only when the reason 1 call did.
        if (0 != *(int*)p)
        {
            InternalDllMain(ptr, 1u, null);
        }
        return p;
    }

    internal static unsafe void DisposePostDllMain(PostDllMain* p)
    {
        // Uses the instance handle saved at creation rather than querying it again.
        if (0 != *(int*)p)
        {
            InternalDllMain(*(HINSTANCE__**)((nint)p + 4), 0u, null);
        }
    }

    internal static unsafe PostRawDllMain* CreatePostRawDllMain(PostRawDllMain* p)
    {
        // Calls the raw DllMain with reason 1 and a null instance, then returns the structure
        // unchanged.
        RawDllMain(null, 1u, null);
        return p;
    }

    internal static unsafe void RegisterRawDllMainExit()
    {
        // Runs the raw DllMain with reason 1 now and registers RawDllMainExit, so the matching
        // reason 0 call happens when the exit list runs.
        RawDllMain(null, 1u, null);
        _atexit_m(&RawDllMainExit);
    }

    internal static unsafe void RawDllMainExit()
    {
        // Exit-list counterpart of RegisterRawDllMainExit: calls the raw DllMain with reason 0 and
        // a null instance.
        RawDllMain(null, 0u, null);
    }
}
