/*
 * Gathers process-wide static state and helpers that let managed code drive Win32 dialogs and
 * manage the load and unload of a mixed native and managed module. Hook handlers check a candidate
 * dialog for a set of control IDs and, once all are present and IsWindowReady agrees, remove both
 * window hooks and hand the window on to DispatchDialog or a dedicated routine. Managed objects
 * are reached from native memory through GCHandle values kept in the first eight bytes of layout
 * blocks, which are allocated, targeted, read and freed in that order. Loading and unloading are
 * coordinated by interlocked counters and flags, with exit callbacks kept in encoded
 * function-pointer lists.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using b;
using DocumentStorage;
using PWRevitIntegr;
using std;

internal partial class Module1
{
	/// <summary>
	/// Stage marker for module loading; ResetLoadProgress puts it back to Idle.
	/// FixedAddressValueType keeps this static value at one fixed address, so native code can hold
	/// a pointer to it.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress.State LoadProgress;

	/// <summary>
	/// Set while a load has been requested but not completed; ResetLoadPending clears it.
	/// </summary>
	[FixedAddressValueType]
	internal static bool IsLoadPending;

	[FixedAddressValueType]
	internal static Progress.State UnloadProgress;

	[FixedAddressValueType]
	internal static Progress.State InitProgress;

	/// <summary>
	/// Kept as an int rather than a bool so OnUninitialize can flip it with Interlocked.Exchange; 0
	/// means unload has not begun and 1 means it has, so only the first caller to swap in 1 runs
	/// the exit callbacks.
	/// </summary>
	[FixedAddressValueType]
	internal static int UnloadStarted;

	/// <summary>
	/// OnUninitialize does nothing while this is 0, so an unload event that arrives before
	/// initialization began cannot run the exit callbacks or lower ActiveDomainCount.
	/// </summary>
	[FixedAddressValueType]
	internal static int InitializeStarted;

	[FixedAddressValueType]
	internal static Progress.State ShutdownProgress;

	/// <summary>
	/// Capacity, in entries, of the app-domain exit list; _initatexit_app_domain sets it to 32,
	/// which is the 256 allocated bytes divided by 8 bytes per function pointer.
	/// </summary>
	[FixedAddressValueType]
	internal static ulong __exit_list_size_app_domain;

	/// <summary>
	/// Start of the app-domain exit list, stored in EncodePointer form, so it must go through
	/// DecodePointer before it is dereferenced.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitbegin_app_domain;

	/// <summary>
	/// End of the used part of the app-domain exit list; equal to the begin pointer right after
	/// _initatexit_app_domain, meaning the list is empty.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Counts nested EnterStateScope calls; ExitStateScope releases the state object when this
	/// drops back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int ReferenceCount;

	/// <summary>
	/// Raw pointer form of a GCHandle; null means no state value is held, and GetStateValue returns
	/// null in that case.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static void* StateHandle;

	/// <summary>
	/// Reverses EncodePointer; the exit-list pointers below are stored encoded and need this before
	/// use.
	/// </summary>
	[DllImport("KERNEL32.dll", ExactSpelling = false, SetLastError = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, EntryPoint = "DecodePointer")]
	[SuppressUnmanagedCodeSecurity]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	public static extern unsafe void* DecodePointer(void* Ptr);

	/// <summary>
	/// Imported from the C runtime DLL; returns the encoded form of a null pointer, for comparison
	/// with other encoded pointers.
	/// </summary>
	[DllImport("MSVCR100.dll", EntryPoint = "_encoded_null", CallingConvention = CallingConvention.Cdecl), SuppressUnmanagedCodeSecurity, ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success), SecurityCritical]
	public static extern unsafe void* _encoded_null();

	/// <summary>
	/// Used by _initatexit_m and _initatexit_app_domain to encode the freshly allocated exit-list
	/// pointers before they are stored.
	/// </summary>
	[SecurityCritical]
	[SuppressUnmanagedCodeSecurity]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[DllImport("KERNEL32.dll", ExactSpelling = false, SetLastError = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, EntryPoint = "EncodePointer")]
	public static extern unsafe void* EncodePointer(void* Ptr);

	/// <summary>
	/// Native allocation taking a byte count; the one-argument delete import further down is the
	/// matching release used by the DestroyNode family.
	/// </summary>
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe void* @new(ulong p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern int __CxxQueryExceptionSize();

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int __CxxDetectRethrow(void* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int HideCaret(NativeWindowHandle* p0);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern uint GetCurrentThreadId();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int GetWindowRect(NativeWindowHandle* p0, tagRECT* p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe long CallNextHookEx(HHOOK__* p0, int p1, ulong p2, long p3);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe void delete(void* p0);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe void ReleaseNativeBlock(void* p0);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe NativeWindowHandle* GetDlgItem(NativeWindowHandle* p0, int p1);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int SetWindowLongW(NativeWindowHandle* p0, int p1, int p2);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int SetWindowPos(NativeWindowHandle* p0, NativeWindowHandle* p1, int p2, int p3, int p4, int p5, uint p6);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern uint GetTickCount();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int ShowWindow(NativeWindowHandle* p0, int p1);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int IsWindow(NativeWindowHandle* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int UnhookWindowsHookEx(HHOOK__* p0);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe long SendMessageW(NativeWindowHandle* p0, uint p1, ulong p2, long p3);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int UpdateWindow(NativeWindowHandle* p0);

	/// <summary>
	/// Wrapped by CopyWideChars, which passes a byte count rather than a character count.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* memmove(void* p0, void* p1, ulong p2);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void RaiseLengthError(sbyte* p0);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe void RaiseOutOfRange(sbyte* p0);

	/// <summary>
	/// Two overloads share this name: this one copies from another native exception, the next
	/// builds one from a pointer to a char string.
	/// </summary>
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe std.exception* CopyNativeException(std.exception* p0, std.exception* p1);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe std.exception* CopyNativeException(std.exception* p0, sbyte** p1);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void DestroyNativeException(std.exception* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe NativeWindowHandle* FindWindowExW(NativeWindowHandle* p0, NativeWindowHandle* p1, char* p2, char* p3);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int GetWindowTextW(NativeWindowHandle* p0, char* p1, int p2);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int EnableWindow(NativeWindowHandle* p0, int p1);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe void OrphanContainerIterators(std._Container_base0* p0);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern void keybd_event(byte p0, byte p1, uint p2, ulong p3);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int GetMenuStringW(HMENU__* p0, uint p1, char* p2, int p3, uint p4);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int _wcsicmp(char* p0, char* p1);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int GlobalUnlock(void* p0);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* GlobalLock(void* p0);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int UnpackDDElParam(uint p0, long p1, ulong* p2, ulong* p3);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int GetDlgCtrlID(NativeWindowHandle* p0);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int KillTimer(NativeWindowHandle* p0, ulong p1);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe int _wtol(char* p0);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int SetWindowTextW(NativeWindowHandle* p0, char* p1);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int SetLayeredWindowAttributes(NativeWindowHandle* p0, uint p1, byte p2, uint p3);

	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe long GetWindowLongPtrW(NativeWindowHandle* p0, int p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* wcsstr(char* p0, char* p1);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int GetClassNameW(NativeWindowHandle* p0, char* p1, int p2);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int PostMessageW(NativeWindowHandle* p0, uint p1, ulong p2, long p3);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe void* AllocateNativeBlock(ulong p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int IsWindowEnabled(NativeWindowHandle* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe long SetWindowLongPtrW(NativeWindowHandle* p0, int p1, long p2);

	/// <summary>
	/// Has no DllImport; MethodImplOptions.Unmanaged marks it as implemented in unmanaged code
	/// within this module, as are the other entry points below that lack DllImport.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void InvokeNativeRoutine();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe NativeWindowHandle* GetWindow(NativeWindowHandle* p0, uint p1);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe NativeWindowHandle* GetForegroundWindow();

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	internal static extern void InvokeNativeCleanup();

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int StgOpenStorage(char* p0, IStorage* p1, uint p2, char** p3, uint p4, IStorage** p5);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	internal static extern unsafe int InternalDllMain(HINSTANCE__* p0, uint p1, void* p2);

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int AfxIsModuleDll();

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern unsafe HINSTANCE__* AfxGetInstanceHandleHelper();

	/// <summary>
	/// Called with reason 1 (DLL_PROCESS_ATTACH) by RunPostRawDllMain and with reason 0
	/// (DLL_PROCESS_DETACH) by RunRawDllMainDetach, both passing null for the instance and reserved
	/// arguments.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int RawDllMain(HINSTANCE__* p0, uint p1, void* p2);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	internal static extern unsafe void* _getFiberPtrId();

	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _amsg_exit(int p0);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	internal static extern void __security_init_cookie();

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern void Sleep(uint p0);

	/// <summary>
	/// Called from RunExitCallbacks only when NativeStartupOwned is set, so native runtime shutdown
	/// happens only from the side that started it.
	/// </summary>
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	internal static extern void _cexit();

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", ExactSpelling = false, SetLastError = true, PreserveSig = true, CallingConvention = CallingConvention.Cdecl)]
	internal static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	[MethodImpl(MethodImplOptions.Unmanaged)]
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void terminate();

	/// <summary>
	/// Thin wrapper; SendMessageW does not return until the target window's procedure has handled
	/// the message, and its result is returned unchanged.
	/// </summary>
	internal unsafe static long SendMessage(NativeWindowHandle* hWnd, uint Msg, ulong wParam, long lParam)
	{
		long num = SendMessageW(hWnd, Msg, wParam, lParam);
		return num;
	}

	/// <summary>
	/// Always reports 0 and does no work.
	/// </summary>
	internal static int _AfxInitManaged() => 0;

	/// <summary>
	/// Queues OnModuleExit on the managed exit list through _atexit_m, so it is invoked when that
	/// list is run at exit.
	/// </summary>
	internal unsafe static void RegisterExitCallback()
	{
		_atexit_m((delegate*<void>)(&OnModuleExit));
	}

	/// <summary>
	/// _Count is in characters, and memmove takes bytes, so it is doubled for the 2-byte char;
	/// copying 5 characters moves 10 bytes. memmove tolerates overlapping ranges and returns the
	/// destination, which is handed back as a char pointer.
	/// </summary>
	internal unsafe static char* CopyWideChars(char* _First1, char* _First2, ulong _Count)
	{
		void* p = memmove(_First1, _First2, _Count * 2uL);
		return (char*)p;
	}

	/// <summary>
	/// Default hook callbacks: attach and release do nothing, and the two handlers below always
	/// report false and never write to *result.
	/// </summary>
	internal unsafe static void OnHookAttached(HookHandlerBase* e, NativeWindowHandle* hWnd)
	{
	}

	internal unsafe static bool HandleHookMessage(HookHandlerBase* e, uint uMsg, ulong wParam, long lParam, long* result)
	{
		return false;
	}

	internal unsafe static bool HandleHookCommand(HookHandlerBase* e, ulong wParam, long lParam, long* result)
	{
		return false;
	}

	internal unsafe static void ReleaseHookHandler(HookHandlerBase* e)
	{
	}

	/// <summary>
	/// Unhooks both hooks and clears their handler references, then traces it; several dialog
	/// handlers below repeat these exact steps inline rather than calling this method.
	/// </summary>
	internal unsafe static void ResetHooks()
	{
		UnhookWindowsHookEx(PrimaryHook);
		PrimaryHookHandler = null;
		UnhookWindowsHookEx(SecondaryHook);
		SecondaryHookHandler = null;
		Logger.WriteTrace("Hooks reset");
	}

	internal unsafe static void ReleaseFileDialogHook(FileDialogHookHandler* e)
	{
	}

	/// <summary>
	/// Reports success without inspecting the window.
	/// </summary>
	internal unsafe static bool HandleFileDialogInit(FileDialogHookHandler* e, NativeWindowHandle* hWnd)
	{
		return true;
	}

	/// <summary>
	/// Treats the handler as its FileDialogHookHandler base and runs the shared file-dialog
	/// teardown on it.
	/// </summary>
	internal unsafe static void HandleFileRvtRefInit(FileRVTRefHookHandler* e)
	{
		DestroyFileDialogHandler((FileDialogHookHandler*)e);
	}

	/// <summary>
	/// Recognises the dialog by three control IDs; if the window isn't ready or any control is
	/// absent, nothing happens and the hooks stay installed for a later call. On a match, control
	/// 2290 is hidden (ShowWindow with 0 is SW_HIDE) before the hooks are removed and the dialog is
	/// dispatched.
	/// </summary>
	internal unsafe static void HandleSaveToCentralDialog(SaveToCentralHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2290);
		if (IsWindowReady(hWnd) && dlgItem != null && GetDlgItem(hWnd, 2815) != null && GetDlgItem(hWnd, 2323) != null)
		{
			ShowWindow((NativeWindowHandle*)dlgItem, 0);
			ResetHooks();
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Allocates a normal GCHandle with no target and writes its 64-bit value into the first 8
	/// bytes of the block; SetHandleTarget later fills the target, and FreeHandle must eventually
	/// release it. Returns the same block pointer.
	/// </summary>
	[SecuritySafeCritical]
	[DebuggerStepThrough]
	internal unsafe static LayoutBlock18* AllocHandle(LayoutBlock18* e)
	{
		System.IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(long*)e = intPtr.ToInt64();
		return e;
	}

	/// <summary>
	/// Frees the GCHandle held in the block and zeroes the slot. A second call would find 0, and
	/// freeing a zero GCHandle throws InvalidOperationException, so each AllocHandle needs exactly
	/// one FreeHandle.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void FreeHandle(LayoutBlock18* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Free();
		*(long*)e = 0L;
	}

	/// <summary>
	/// Only the target changes; the handle value in the block stays the same, so native copies of
	/// the block keep seeing the new object.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static LayoutBlock18* SetHandleTarget(LayoutBlock18* e, string t)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Target = t;
		return e;
	}

	/// <summary>
	/// Casts the target to string; a target of another type throws InvalidCastException, and a
	/// handle with no target yields null.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static string GetHandleTarget(LayoutBlock18* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (string)gCHandle.Target;
	}

	/// <summary>
	/// Same slot pattern as FreeHandle, for the block that holds a DsDocument handle.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void FreeDocumentHandle(LayoutBlock14* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Free();
		*(long*)e = 0L;
	}

	/// <summary>
	/// Reads the handle value from the block and casts its target to DsDocument; null if no target
	/// has been set.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static DsDocument GetDocumentFromHandle(LayoutBlock14* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (DsDocument)gCHandle.Target;
	}

	/// <summary>
	/// Same slot pattern as FreeHandle, for the block that holds a List&lt;DsDocument&gt; handle.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeListHandle(LayoutBlock15* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Free();
		*(long*)e = 0L;
	}

	/// <summary>
	/// Reinterprets the buffer pointer and forwards to the core release; this and the next wrapper
	/// add no logic of their own.
	/// </summary>
	internal unsafe static void ReleaseStringNode(RawBuffer88B* e)
	{
		ReleaseStringNodeCore((fr*)e);
	}

	internal unsafe static void ReleaseWStringNode(RawBuffer88A* e)
	{
		ReleaseWStringNodeCore((fs*)e);
	}

	/// <summary>
	/// Pure pass-through; the result of AssignStringCore is returned as is.
	/// </summary>
	internal unsafe static z* AssignString(z* e, z* _Right)
	{
		z* result = AssignStringCore(e, _Right);
		return result;
	}

	/// <summary>
	/// Builds a node from _Val, inserts it at m through InsertStringNode and returns m, the same
	/// pointer the caller passed in for the result.
	/// </summary>
	internal unsafe static fw* CreateStringIterator(bd* e, fw* m, RawBuffer48B* _Val)
	{
		InsertStringNode(e, m, BuildStringNode((cc*)e, _Val), false);
		return m;
	}

	/// <summary>
	/// Same build-then-insert shape as CreateStringIterator; this one and CreateWStringRange differ
	/// only in which builder turns _Val into the inserted range.
	/// </summary>
	internal unsafe static fx* CreateStringRange(bc* e, fx* m, RawBuffer88B* _Val)
	{
		InsertStringRange(e, m, BuildStringRange((bx*)e, _Val), false);
		return m;
	}

	internal unsafe static fx* CreateWStringRange(bc* e, fx* m, RawBuffer88A* _Val)
	{
		InsertStringRange(e, m, BuildWStringRange((bx*)e, _Val), false);
		return m;
	}

	internal unsafe static void ConstructNode(bz* _Alval, cm* _Pdest, RawBuffer48B* _Src)
	{
		ConstructNodeCore(_Alval, _Pdest, _Src);
	}

	/// <summary>
	/// Two-argument overload that does nothing; the node-destroy methods below pass a single
	/// pointer and so bind to the one-argument native delete import instead.
	/// </summary>
	internal unsafe static void delete(void* e, void* m)
	{
	}

	/// <summary>
	/// The count param_1 is ignored; the node is released with a single native delete call.
	/// </summary>
	internal unsafe static void DestroyNode(ci* e, cj._Node* _Ptr, ulong param_1)
	{
		delete((void*)_Ptr);
	}

	internal unsafe static void DestroyNodeList(bu* _Alval, cl* _Pdest)
	{
		DestroyNodeListCore((cw*)_Pdest);
	}

	internal unsafe static void DestroyWNode(cf* e, cg._Node* _Ptr, ulong param_1)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Unlike AssignString, calls the four-argument AssignStringCore overload with start 0 and
	/// count ulong.MaxValue.
	/// </summary>
	internal unsafe static z* AssignStringRange(z* e, z* _Right)
	{
		z* result = AssignStringCore(e, (z*)_Right, 0uL, ulong.MaxValue);
		return result;
	}

	/// <summary>
	/// Reads no memory; it only reinterprets the node address as a pointer-to-node-pointer.
	/// </summary>
	internal unsafe static cj._Node** GetNodeHandle(cj._Node* _Pnode)
	{
		return (cj._Node**)_Pnode;
	}

	/// <summary>
	/// Compares only the first 8 bytes of each operand; equal first words mean equal, whatever
	/// follows.
	/// </summary>
	internal unsafe static bool IsNotEqual(ai* e, ai* _Right)
	{
		return *(long*)e != *(long*)_Right;
	}

	internal unsafe static cg._Node** GetWNodeHandle(cg._Node* _Pnode)
	{
		return (cg._Node**)_Pnode;
	}

	/// <summary>
	/// Matches on three control IDs plus IsWindowReady; until all are satisfied the call is a no-op
	/// and the hooks remain.
	/// </summary>
	internal unsafe static void HandleManageImagesDialog(ManageImagesHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2092);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2895);
		NativeWindowHandle* dlgItem3 = GetDlgItem(hWnd, 2892);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null && dlgItem3 != null)
		{
			ResetHooks();
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Two controls identify this dialog; the hook removal is written inline with the same effect
	/// as ResetHooks.
	/// </summary>
	internal unsafe static void HandleFamilyTypesDialog(FamilyTypesHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2023);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2025);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Same two-control check and inline hook removal as HandleFamilyTypesDialog, with different
	/// IDs.
	/// </summary>
	internal unsafe static void HandleProjectParametersDialog(ProjectParametersHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2137);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2581);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Three controls must be present; uses ResetHooks for the removal.
	/// </summary>
	internal unsafe static void HandleEditSharedParamsDialog(EditSharedParamsHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2240);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2468);
		NativeWindowHandle* dlgItem3 = GetDlgItem(hWnd, 2193);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null && dlgItem3 != null)
		{
			ResetHooks();
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// A single control is enough to identify this dialog.
	/// </summary>
	internal unsafe static void HandleFillPatternsDialog(FillPatternsHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2001);
		if (IsWindowReady(hWnd) && dlgItem != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// A single control identifies this dialog; the remaining steps match HandleFillPatternsDialog.
	/// </summary>
	internal unsafe static void HandlePropertySetDialog(PropertySetHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 4029);
		if (IsWindowReady(hWnd) && dlgItem != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Equality counterpart of IsNotEqual, again looking only at the first 8 bytes.
	/// </summary>
	internal unsafe static bool IsSameIterator(ah* e, ah* _Right)
	{
		return *(long*)e == *(long*)_Right;
	}

	/// <summary>
	/// Dereferences the first field of the structure and returns it as the head node.
	/// </summary>
	internal unsafe static bs._Node* GetListHead(bt* e)
	{
		return *(bs._Node**)e;
	}

	internal unsafe static void ClearStringList(az* e)
	{
		ClearStringListCore((bi*)e);
	}

	/// <summary>
	/// The _Alval argument is unused; the clear acts only on _Pdest.
	/// </summary>
	internal unsafe static void ClearStringListAlloc(bo* _Alval, az* _Pdest)
	{
		ClearStringListCore((bi*)_Pdest);
	}

	internal unsafe static void DestroyListNode(cd* e, bs._Node* _Ptr, ulong param_1)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Clears through ClearListCore and returns the same pointer it was given, so calls can be
	/// chained.
	/// </summary>
	internal unsafe static ah* ClearList(ah* e)
	{
		ClearListCore((bt*)e);
		return e;
	}

	internal unsafe static bs._Node** GetListNodeHandle(bs._Node* _Pnode)
	{
		return (bs._Node**)_Pnode;
	}

	internal unsafe static void ClearMap(ao* e)
	{
		ClearMapCore((bc*)e);
	}

	/// <summary>
	/// Same allocate-with-null-target pattern as AllocHandle, for the block that later holds a
	/// List&lt;RefInfo&gt;.
	/// </summary>
	[DebuggerStepThrough]
	[SecuritySafeCritical]
	internal unsafe static LayoutBlock16* AllocRefListHandle(LayoutBlock16* e)
	{
		System.IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(long*)e = intPtr.ToInt64();
		return e;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeRefListHandle(LayoutBlock16* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Free();
		*(long*)e = 0L;
	}

	/// <summary>
	/// The strictest match here: four controls plus IsWindowReady must all succeed before the hooks
	/// are reset and the dialog is dispatched.
	/// </summary>
	internal unsafe static void HandleEditingRequestDialog(EditingRequestHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2168);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2658);
		NativeWindowHandle* dlgItem3 = GetDlgItem(hWnd, 2657);
		NativeWindowHandle* dlgItem4 = GetDlgItem(hWnd, 2659);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null && dlgItem3 != null && dlgItem4 != null)
		{
			ResetHooks();
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	internal unsafe static void DestroyIntNode(bg* e, int* _Ptr, ulong param_1)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Release runs the export-image teardown on the same pointer viewed as an
	/// ExportImageHookHandler.
	/// </summary>
	internal unsafe static void ReleaseExportRoomAreaHook(ExportRoomAreaHookHandler* e)
	{
		ReleaseExportImageHook((ExportImageHookHandler*)e);
	}

	internal unsafe static void ReleaseFileLoadGrpHook(FileLoadGRPHookHandler* e)
	{
		DestroyFileDialogHandler((FileDialogHookHandler*)e);
	}

	/// <summary>
	/// Same read as GetDocumentListHandleTarget; both return the handle's target cast to
	/// List&lt;DsDocument&gt;.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static List<DsDocument> GetDocumentList(LayoutBlock15* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (List<DsDocument>)gCHandle.Target;
	}

	/// <summary>
	/// Allocate, free and set for the Hashtable block follow the same pattern as AllocHandle,
	/// FreeHandle and SetHandleTarget.
	/// </summary>
	[DebuggerStepThrough]
	[SecuritySafeCritical]
	internal unsafe static LayoutBlock17* AllocTableHandle(LayoutBlock17* e)
	{
		System.IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(long*)e = intPtr.ToInt64();
		return e;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeTableHandle(LayoutBlock17* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Free();
		*(long*)e = 0L;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static LayoutBlock17* SetTableHandleTarget(LayoutBlock17* e, Hashtable t)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Target = t;
		return e;
	}

	/// <summary>
	/// Posts CB_SETCURSEL (334) to pick iItem, then gets the item count: listSize -1 means query it
	/// with a synchronous CB_GETCOUNT (326), any other value is taken as the count. WM_COMMAND
	/// (273) with fixed wParam values is posted to the parent before and after the simulated keys.
	/// All other messages are posted, so they are handled later, after this method returns.
	/// </summary>
	internal unsafe static void SelectComboItem(NativeWindowHandle* hWnd, NativeWindowHandle* hCombo, int iItem, int listSize)
	{
		PostMessageW(hCombo, 334u, (ulong)iItem, 0L);
		long num;
		if (listSize == -1)
		{
			long num2 = SendMessageW(hCombo, 326u, 0uL, 0L);
			num = num2;
		}
		else
		{
			num = (long)listSize;
		}
		long num3 = num;
		PostMessageW(hWnd, 273u, 853016579uL, (long)(nint)hCombo);
		// Arrow keys (WM_KEYDOWN 256 and WM_KEYUP 257 with VK_DOWN 40 or VK_UP 38) step the
		// selection away and back, so it ends on iItem through keyboard input. With 5 items and
		// iItem 2, Down then Up is used; with iItem 4, which equals 5 - 1, Up then Down is used,
		// since Down from the last item cannot move.
		if (iItem != num3 - 1)
		{
			PostMessageW(hCombo, 256u, 40uL, 1376257L);
			PostMessageW(hCombo, 257u, 40uL, 1376257L);
			PostMessageW(hCombo, 256u, 38uL, 1343489L);
			PostMessageW(hCombo, 257u, 38uL, 1343489L);
		}
		else
		{
			PostMessageW(hCombo, 256u, 38uL, 1343489L);
			PostMessageW(hCombo, 257u, 38uL, 1343489L);
			PostMessageW(hCombo, 256u, 40uL, 1376257L);
			PostMessageW(hCombo, 257u, 40uL, 1376257L);
		}
		PostMessageW(hWnd, 273u, 853016580uL, (long)(nint)hCombo);
	}

	/// <summary>
	/// Synchronous variant: each SendMessageW is handled before the next one is sent, the count is
	/// always queried, and no WM_COMMAND messages are sent to hWnd.
	/// </summary>
	internal unsafe static void SelectComboItemSync(NativeWindowHandle* hWnd, NativeWindowHandle* hCombo, int iItem)
	{
		SendMessageW(hCombo, 334u, (ulong)iItem, 0L);
		if (iItem != SendMessageW(hCombo, 326u, 0uL, 0L) - 1)
		{
			SendMessageW(hCombo, 256u, 40uL, 1376257L);
			SendMessageW(hCombo, 257u, 40uL, 1376257L);
			SendMessageW(hCombo, 256u, 38uL, 1343489L);
			SendMessageW(hCombo, 257u, 38uL, 1343489L);
		}
		else
		{
			SendMessageW(hCombo, 256u, 38uL, 1343489L);
			SendMessageW(hCombo, 257u, 38uL, 1343489L);
			SendMessageW(hCombo, 256u, 40uL, 1376257L);
			SendMessageW(hCombo, 257u, 40uL, 1376257L);
		}
	}

	/// <summary>
	/// BM_GETCHECK (240) returning 1 (BST_CHECKED) counts as checked; any other value counts as
	/// unchecked. Only when that differs from bState is a toggle simulated: WM_SETFOCUS (7), space
	/// key down and up (VK_SPACE 32), then WM_KILLFOCUS (8). The messages are posted, so the new
	/// state appears after this method returns.
	/// </summary>
	internal unsafe static void SetCheckBoxState(NativeWindowHandle* hChkBox, bool bState)
	{
		bool flag = ((1 == SendMessageW(hChkBox, 240u, 0uL, 0L)) ? true : false);
		if (flag != bState)
		{
			PostMessageW(hChkBox, 7u, 0uL, 0L);
			PostMessageW(hChkBox, 256u, 32uL, 233473L);
			PostMessageW(hChkBox, 257u, 32uL, 233473L);
			PostMessageW(hChkBox, 8u, 0uL, 0L);
		}
	}

	/// <summary>
	/// Adds WS_EX_LAYERED (0x80000) to the extended style (index -20 is GWL_EXSTYLE), then sets
	/// alpha 0 with LWA_ALPHA (2), so the window stays in place but draws nothing visible.
	/// </summary>
	internal unsafe static void MakeWindowTransparent(NativeWindowHandle* hWnd)
	{
		long windowLongPtrW = GetWindowLongPtrW(hWnd, -20);
		SetWindowLongPtrW(hWnd, -20, windowLongPtrW | 0x80000);
		SetLayeredWindowAttributes(hWnd, 0u, 0, 2u);
	}

	/// <summary>
	/// -524289 equals ~0x80000, so only the layered bit is cleared and every other extended style
	/// bit is kept; the alpha set by MakeWindowTransparent is not touched here.
	/// </summary>
	internal unsafe static void MakeWindowOpaque(NativeWindowHandle* hWnd)
	{
		long windowLongPtrW = GetWindowLongPtrW(hWnd, -20);
		SetWindowLongPtrW(hWnd, -20, windowLongPtrW & -524289);
	}

	/// <summary>
	/// Sends WM_CHAR (258) with a space character to control 13006 of the dialog and waits for it
	/// to be handled.
	/// </summary>
	internal unsafe static void ClickFileDialogButton(FileDialogHookHandler* e, NativeWindowHandle* hWnd)
	{
		SendMessageW(GetDlgItem(hWnd, 13006), 258u, 32uL, 0L);
	}

	/// <summary>
	/// True only when all three controls exist; unlike the dialog handlers, IsWindowReady is not
	/// consulted.
	/// </summary>
	internal unsafe static bool HasFileOpenControls(FileOpenHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2275);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2274);
		NativeWindowHandle* dlgItem3 = GetDlgItem(hWnd, 3601);
		if (dlgItem3 != null && dlgItem != null && dlgItem2 != null)
		{
			return true;
		}
		return false;
	}

	/// <summary>
	/// Same all-three-controls test as HasFileOpenControls, with different IDs.
	/// </summary>
	internal unsafe static bool HasFileLoadGrpControls(FileLoadGRPHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2604);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2622);
		NativeWindowHandle* dlgItem3 = GetDlgItem(hWnd, 2621);
		if (dlgItem != null && dlgItem2 != null && dlgItem3 != null)
		{
			return true;
		}
		return false;
	}

	/// <summary>
	/// Queues OnModuleUnload on the managed exit list, alongside OnModuleExit from
	/// RegisterExitCallback.
	/// </summary>
	internal unsafe static void RegisterUnloadCallback()
	{
		_atexit_m((delegate*<void>)(&OnModuleUnload));
	}

	/// <summary>
	/// EnumChildWindows callback that always returns 1, so enumeration runs over every child. A
	/// child that isn't ready, or a zero lParam, is skipped. The first two matches return at once,
	/// but a child can trigger both the tertiary and the optional callback.
	/// </summary>
	internal unsafe static int EnumChildWindowsHandler(NativeWindowHandle* hChild, long lParam)
	{
		if (!IsWindowReady(hChild))
		{
			return 1;
		}
		if (lParam == 0)
		{
			return 1;
		}
		if (GetDlgItem(hChild, 3989) != null)
		{
			OnPrimaryChildFound(lParam, hChild);
			return 1;
		}
		if (GetDlgItem(hChild, 3883) != null)
		{
			OnSecondaryChildFound(lParam, hChild);
			return 1;
		}
		if (GetDlgItem(hChild, 3960) != null)
		{
			OnTertiaryChildFound(lParam, hChild);
		}
		if (GetDlgItem(hChild, 4123) != null)
		{
			OnOptionalChildFound(lParam, hChild);
		}
		return 1;
	}

	/// <summary>
	/// Returns 0 on the first ready child that holds control 3985, which stops the enumeration
	/// after one match; a zero lParam never matches.
	/// </summary>
	internal unsafe static int EnumChildWindowsSearch(NativeWindowHandle* hChild, long lParam)
	{
		if (IsWindowReady(hChild) && GetDlgItem(hChild, 3985) != null && lParam != 0)
		{
			OnSearchChildFound(lParam, hChild);
			return 0;
		}
		return 1;
	}

	/// <summary>
	/// Same stop-at-first-match logic as EnumChildWindowsSearch, for control 2189.
	/// </summary>
	internal unsafe static int EnumChildWindowsMatch(NativeWindowHandle* hChild, long lParam)
	{
		if (IsWindowReady(hChild) && GetDlgItem(hChild, 2189) != null && lParam != 0)
		{
			OnMatchChildFound(lParam, hChild);
			return 0;
		}
		return 1;
	}

	/// <summary>
	/// Two controls identify this dialog; the hooks are removed inline before the dialog is
	/// dispatched.
	/// </summary>
	internal unsafe static void HandleNewSheetDialog(NewSheetHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2007);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2009);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Acts only when DocStorage integration is enabled and the message is WM_LBUTTONUP (514); it
	/// then runs Worksets with CommandInProgress set and reports the message as handled. Every
	/// other message returns false.
	/// </summary>
	internal unsafe static bool HandleWorksetsStatusBarMessage(StatusBarWorksetsHook* e, uint uMsg, ulong wParam, long lParam, long* result)
	{
		if (!DocStorage.Instance.IntegrationEnabled)
		{
			return false;
		}
		if (514L == uMsg)
		{
			RevitPlugin.Instance.CommandInProgress = true;
			new Worksets().Execute();
			RevitPlugin.Instance.CommandInProgress = false;
			return true;
		}
		return false;
	}

	/// <summary>
	/// Same shape as HandleWorksetsStatusBarMessage, running EditingRequests instead.
	/// </summary>
	internal unsafe static bool HandleEditRequestStatusBarMessage(StatusBarEditRequestHook* e, uint uMsg, ulong wParam, long lParam, long* result)
	{
		if (!DocStorage.Instance.IntegrationEnabled)
		{
			return false;
		}
		if (514L == uMsg)
		{
			RevitPlugin.Instance.CommandInProgress = true;
			new EditingRequests().Execute();
			RevitPlugin.Instance.CommandInProgress = false;
			return true;
		}
		return false;
	}

	/// <summary>
	/// Recognition is left to IsTypePropDialog rather than a control-ID test, and on a match the
	/// window goes to ProcessTypePropDialog instead of DispatchDialog.
	/// </summary>
	internal unsafe static void HandleTypePropDialog(TypePropHookHandler* e, NativeWindowHandle* hWnd)
	{
		if (IsTypePropDialog(e, hWnd))
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			ProcessTypePropDialog(e, hWnd);
		}
	}

	/// <summary>
	/// On a match with lParam 0 it keeps enumerating (returns 1) rather than stopping; with a
	/// nonzero lParam it reports the child and stops.
	/// </summary>
	internal unsafe static int EnumChildTypeProp(NativeWindowHandle* hChild, long lParam)
	{
		if (IsWindowReady(hChild) && GetDlgItem(hChild, 2827) != null)
		{
			if (lParam == 0)
			{
				return 1;
			}
			OnTypePropChildFound(lParam, hChild);
			return 0;
		}
		return 1;
	}

	internal unsafe static int EnumChildParameter(NativeWindowHandle* hChild, long lParam)
	{
		if (IsWindowReady(hChild) && GetDlgItem(hChild, 2191) != null)
		{
			if (lParam == 0)
			{
				return 1;
			}
			OnParameterChildFound(lParam, hChild);
			return 0;
		}
		return 1;
	}

	/// <summary>
	/// This getter and GetTableHandleTargetAlt are identical: both cast the handle target to
	/// Hashtable.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static Hashtable GetTableHandleTarget(LayoutBlock17* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (Hashtable)gCHandle.Target;
	}

	[SecuritySafeCritical]
	internal unsafe static Hashtable GetTableHandleTargetAlt(LayoutBlock17* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (Hashtable)gCHandle.Target;
	}

	/// <summary>
	/// Set and get for the List&lt;RefInfo&gt; block follow the same slot pattern as
	/// SetHandleTarget and GetHandleTarget.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static LayoutBlock16* SetRefListHandleTarget(LayoutBlock16* e, List<RefInfo> t)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Target = t;
		return e;
	}

	[SecuritySafeCritical]
	internal unsafe static List<RefInfo> GetRefListHandleTarget(LayoutBlock16* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (List<RefInfo>)gCHandle.Target;
	}

	/// <summary>
	/// Replaces the DsDocument held by the block; the handle itself is unchanged, so
	/// GetDocumentFromHandle then returns t.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static LayoutBlock14* SetDocumentHandleTarget(LayoutBlock14* e, DsDocument t)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Target = t;
		return e;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static LayoutBlock15* SetDocumentListHandleTarget(LayoutBlock15* e, List<DsDocument> t)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		gCHandle.Target = t;
		return e;
	}

	[SecuritySafeCritical]
	internal unsafe static List<DsDocument> GetDocumentListHandleTarget(LayoutBlock15* e)
	{
		long intPtr = *(long*)e;
		IntPtr value = new IntPtr(intPtr);
		GCHandle gCHandle = (GCHandle)value;
		return (List<DsDocument>)gCHandle.Target;
	}

	/// <summary>
	/// Reinterprets the buffer and forwards to ClearStringVectorCore.
	/// </summary>
	internal unsafe static void ClearStringVector(RawBuffer80* e)
	{
		ClearStringVectorCore((gq*)e);
	}

	/// <summary>
	/// As with the other node-destroy methods, param_1 is ignored and a single delete frees the
	/// pointer.
	/// </summary>
	internal unsafe static void DestroyULongNode(gn* e, ulong* _Ptr, ulong param_1)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// One control identifies this dialog; hooks are removed inline before dispatch.
	/// </summary>
	internal unsafe static void HandleSharedParametersDialog(SharedParametersHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2469);
		if (IsWindowReady(hWnd) && dlgItem != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Two controls identify this dialog; the remaining steps match the other inline-reset
	/// handlers.
	/// </summary>
	internal unsafe static void HandleParameterPropsDialog(ParameterPropsHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 2586);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 2578);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			DispatchDialog((HookHandlerBase*)e, hWnd);
		}
	}

	/// <summary>
	/// Release does nothing beyond removing both hooks and tracing, with the same steps as
	/// ResetHooks.
	/// </summary>
	internal unsafe static void ReleaseRenderBackgroundHook(RenderSelectBackgroundDlgHookHandler* e)
	{
		UnhookWindowsHookEx(PrimaryHook);
		PrimaryHookHandler = null;
		UnhookWindowsHookEx(SecondaryHook);
		SecondaryHookHandler = null;
		Logger.WriteTrace("Hooks reset");
	}

	internal unsafe static ah* ClearStringMap(ah* e)
	{
		ClearStringMapCore((bt*)e);
		return e;
	}

	internal unsafe static z* CastToStringList(az* _Val)
	{
		return (z*)_Val;
	}

	/// <summary>
	/// Instead of dispatching, this dialog is closed by sending WM_COMMAND (273) with IDOK (1),
	/// which is handled before the call returns.
	/// </summary>
	internal unsafe static void HandleEditRequestMessageDialog(EditRequestMsgHookHandler* e, NativeWindowHandle* hWnd)
	{
		NativeWindowHandle* dlgItem = GetDlgItem(hWnd, 4060);
		NativeWindowHandle* dlgItem2 = GetDlgItem(hWnd, 4061);
		if (IsWindowReady(hWnd) && dlgItem != null && dlgItem2 != null)
		{
			UnhookWindowsHookEx(PrimaryHook);
			PrimaryHookHandler = null;
			UnhookWindowsHookEx(SecondaryHook);
			SecondaryHookHandler = null;
			Logger.WriteTrace("Hooks reset");
			SendMessageW(hWnd, 273u, 1uL, 0L);
		}
	}

	internal unsafe static bl._Node** GetNodeBlockHandle(bl._Node* _Pnode)
	{
		return (bl._Node**)_Pnode;
	}

	internal unsafe static void DestroyNodeBlock(ck* e, bl._Node* _Ptr, ulong param_1)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Each status-bar hook reports a fixed ID; the base StatusBarItemHook reports -1.
	/// </summary>
	internal unsafe static int GetEditRequestStatusBarId(StatusBarEditRequestHook* e)
	{
		return 752;
	}

	internal unsafe static int GetWorksetsStatusBarId(StatusBarWorksetsHook* e)
	{
		return 33460;
	}

	internal unsafe static int GetStatusBarItemId(StatusBarItemHook* e)
	{
		return -1;
	}

	internal unsafe static void ReleaseFileOpenHook(FileOpenHookHandler* e)
	{
		DestroyFileDialogHandler((FileDialogHookHandler*)e);
	}

	/// <summary>
	/// Copies the null-terminated wide string into a managed string before handing it to
	/// DocStorage, so the native buffer is not needed after the call.
	/// </summary>
	internal unsafe static PermRes HandleBeforeDatFilesModified(char* Value)
	{
		string value = new string(Value);
		return DocStorage.Instance.HandleBeforeDatFilesModified(value);
	}

	/// <summary>
	/// Runs RawDllMain with reason 1 and returns the same pointer it received.
	/// </summary>
	internal unsafe static PostRawDllMain* RunPostRawDllMain(PostRawDllMain* e)
	{
		RawDllMain(null, 1u, null);
		return e;
	}

	internal unsafe static void RunRawDllMainDetach()
	{
		RawDllMain(null, 0u, null);
	}

	/// <summary>
	/// Returns true when __native_dllmain_reason is uint.MaxValue, or when __native_vcclrit_reason
	/// is not uint.MaxValue. Otherwise it returns true only if the dllmain reason is neither 0 nor
	/// 1: reason 1 with the vcclrit reason at uint.MaxValue gives false, while reason 2 gives true.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeDllMainPending()
	{
		int result;
		if (__native_dllmain_reason == uint.MaxValue)
		{
			result = 0;
		}
		else
		{
			int num = 1;
			result = num;
		}
		nint num3;
		if (result == 0)
		{
			num3 = 1;
		}
		else
		{
			int num2;
			if (__native_vcclrit_reason == uint.MaxValue)
			{
				num2 = 0;
			}
			else
			{
				int num = 1;
				num2 = num;
			}
			num3 = num2;
		}
		if (num3 != 0)
		{
			return true;
		}
		int result2;
		if (__native_dllmain_reason != 1 && __native_dllmain_reason != 0)
		{
			int num = 1;
			result2 = num;
		}
		else
		{
			result2 = 0;
		}
		return (byte)result2 != 0;
	}

	/// <summary>
	/// Wraps both the exception that failed the load and the one raised while cleaning up after it,
	/// so neither is lost.
	/// </summary>
	internal static void ThrowNestedLoadException(Exception innerException, Exception nestedException)
	{
		throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
	}

	internal static void ThrowModuleLoadException(string errorMessage)
	{
		throw new ModuleLoadException(errorMessage);
	}

	internal static void ThrowModuleLoadExceptionWithInner(string errorMessage, Exception innerException)
	{
		throw new ModuleLoadException(errorMessage, innerException);
	}

	internal static void AddUninitializeHandler(EventHandler handler)
	{
		ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
	}

	/// <summary>
	/// The cookie argument is never read, and the method always returns 0.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static int KeepCookieAlive(void* cookie)
	{
		GC.KeepAlive(2147483647);
		return 0;
	}

	/// <summary>
	/// True when the managed side needs setup and hasn't had it, or when the native side needs
	/// setup, hasn't had it, and native startup is still in the uninitialized state.
	/// </summary>
	[SecuritySafeCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool ShouldRunStartup()
	{
		int result;
		if ((NeedsManagedInit() && !ManagedInitialized) || (NeedsNativeInit() && !NativeInitialized && __native_startup_state == __enative_startup_state.__uninitialized))
		{
			int num = 1;
			result = num;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsIntegrationActive()
	{
		return IntegrationActiveFlag;
	}

	/// <summary>
	/// These resets put one flag, counter or progress value back to its idle value each; none of
	/// them takes a lock.
	/// </summary>
	internal static void ResetInitializeStarted()
	{
		InitializeStarted = 0;
	}

	internal static void ResetUnloadStarted()
	{
		UnloadStarted = 0;
	}

	internal static void ResetLoadPending()
	{
		IsLoadPending = false;
	}

	internal static void ResetLoadProgress()
	{
		LoadProgress = Progress.State.Idle;
	}

	internal static void ResetInitProgress()
	{
		InitProgress = Progress.State.Idle;
	}

	internal static void ResetShutdownProgress()
	{
		ShutdownProgress = Progress.State.Idle;
	}

	internal static void ResetUnloadProgress()
	{
		UnloadProgress = Progress.State.Idle;
	}

	/// <summary>
	/// The message is stored in the block's string handle before InitializeDefaultDomain runs, so
	/// if that call throws, LoadModuleNative reports this text through GetHandleTarget as the
	/// failing stage.
	/// </summary>
	[SecurityCritical]
	internal unsafe static void SetDefaultAppDomainFailure(LanguageSupport* e)
	{
		SetHandleTarget((LayoutBlock18*)e, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		InitializeDefaultDomain();
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void SetUnloadRegistrationFailure(LanguageSupport* e)
	{
		// Same marker pattern: the message is set first, then OnUninitialize is registered, so a
		// failure during registration is reported with this text.
		SetHandleTarget((LayoutBlock18*)e, "The C++ module failed to load during registration for the unload events.\n");
		EventHandler handler = OnUninitialize;
		AddUninitializeHandler(handler);
	}

	[SecurityCritical]
	internal static void RunAppExitCallback()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs the managed exit callbacks first, then shuts down the native runtime with _cexit only
	/// if this side owned its startup. Clearing ManagedInitialized and NativeInitialized, and
	/// putting the startup state back to uninitialized, lets ShouldRunStartup report true again.
	/// Always returns 0.
	/// </summary>
	[SecurityCritical]
	internal unsafe static int RunExitCallbacks(void* cookie)
	{
		_exit_callback();
		ManagedInitialized = false;
		if (NativeStartupOwned)
		{
			_cexit();
			__native_startup_state = __enative_startup_state.__uninitialized;
			NativeStartupOwned = false;
		}
		NativeInitialized = false;
		return 0;
	}

	[PrePrepareMethod]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void OnUninitialize(object source, EventArgs arguments)
	{
		// Runs at most once, and only after initialization began; when the decrement brings
		// ActiveDomainCount to 0, the default domain is also uninitialized after the app exit
		// callback.
		if (InitializeStarted != 0 && Interlocked.Exchange(ref UnloadStarted, 1) == 0)
		{
			int num = Interlocked.Decrement(ref ActiveDomainCount);
			bool num2 = (byte)((num == 0) ? 1 : 0) != 0;
			RunAppExitCallback();
			if (num2)
			{
				UninitializeDefaultDomain();
			}
		}
	}

	/// <summary>
	/// Rolls back the ActiveDomainCount increment made in LoadModuleNative and runs the exit
	/// callbacks; any exception raised during this cleanup is rethrown as
	/// ModuleLoadExceptionHandlerException together with the original failure.
	/// </summary>
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void ReleaseOnLoadFailure(LanguageSupport* e, Exception innerException)
	{
		bool flag;
		try
		{
			flag = (byte)((Interlocked.Decrement(ref ActiveDomainCount) == 0) ? 1 : 0) != 0;
			RunAppExitCallback();
			if (flag)
			{
				UninitializeDefaultDomain();
			}
		}
		catch (System.Exception ex)
		{
			ThrowNestedLoadException(innerException, ex);
		}
		catch
		{
			ThrowNestedLoadException(innerException, null);
		}
	}

	/// <summary>
	/// The LanguageSupport block begins with the same 8-byte handle slot as LayoutBlock18, so the
	/// generic handle helpers are reused on it.
	/// </summary>
	[SecurityCritical]
	internal unsafe static LanguageSupport* AllocLanguageSupport(LanguageSupport* e)
	{
		AllocHandle((LayoutBlock18*)e);
		return e;
	}

	[SecurityCritical]
	internal unsafe static void FreeLanguageSupport(LanguageSupport* e)
	{
		FreeHandle((LayoutBlock18*)e);
	}

	/// <summary>
	/// The increment sits in the finally of an empty try inside a constrained region, so the
	/// increment and the flag assignment run together even if a thread abort arrives. The flag
	/// makes rollback happen only if the count was raised. Any failure becomes a
	/// ModuleLoadException whose message is the stage text last stored in the block.
	/// </summary>
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[DebuggerStepThrough]
	internal unsafe static void LoadModuleNative(LanguageSupport* e)
	{
		bool flag = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			SetHandleTarget((LayoutBlock18*)e, "The C++ module failed to load.\n");
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref ActiveDomainCount);
				flag = true;
			}
			InitializeModule(e);
		}
		catch (System.Exception ex)
		{
			if (flag)
			{
				ReleaseOnLoadFailure(e, ex);
			}
			ThrowModuleLoadExceptionWithInner(GetHandleTarget((LayoutBlock18*)e), ex);
		}
		catch
		{
			if (flag)
			{
				ReleaseOnLoadFailure(e, null);
			}
			ThrowModuleLoadExceptionWithInner(GetHandleTarget((LayoutBlock18*)e), null);
		}
	}

	/// <summary>
	/// Turns the raw StateHandle back into a GCHandle and returns it boxed as a ValueType; returns
	/// null when no handle is stored.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static ValueType GetStateValue()
	{
		IntPtr t;
		if (StateHandle != null)
		{
			System.IntPtr intPtr = new System.IntPtr(StateHandle);
			t = intPtr;
			return (ValueType)GCHandle.FromIntPtr(t);
		}
		return null;
	}

	/// <summary>
	/// StateHandle is cleared before StoreStateValue runs, so a stale handle is never visible while
	/// the new value is stored.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void SetStateValue(object value)
	{
		StateHandle = null;
		StoreStateValue(value);
	}

	[SecuritySafeCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool HasStateHandle()
	{
		if (GetStateObject() != null)
		{
			return true;
		}
		return false;
	}

	/// <summary>
	/// The first scope creates a fresh lock object and restarts the count, so the first call leaves
	/// ReferenceCount at 1.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void EnterStateScope()
	{
		if (!HasStateHandle())
		{
			SetStateValue(new object());
			ReferenceCount = 0;
		}
		ReferenceCount++;
	}

	/// <summary>
	/// Each EnterStateScope needs a matching call here; when the count returns to 0 the state
	/// object is released.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void ExitStateScope()
	{
		ReferenceCount--;
		if (ReferenceCount == 0)
		{
			ReleaseStateObject();
		}
	}

	/// <summary>
	/// Monitor.Enter on the shared state object; Monitor requires ExitStateLock to be called from
	/// the same thread.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void EnterStateLock()
	{
		Monitor.Enter(GetStateObject());
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void ExitStateLock()
	{
		Monitor.Exit(GetStateObject());
	}

	/// <summary>
	/// Takes the lock only when a state object exists and reports whether it did; TryExitStateLock
	/// mirrors this, so the pair balances only if the state object is still present at exit.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static bool TryEnterStateLock()
	{
		bool result = false;
		if (HasStateHandle())
		{
			EnterStateLock();
			result = true;
		}
		return result;
	}

	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	[DebuggerStepThrough]
	internal unsafe static bool TryExitStateLock()
	{
		bool result = false;
		if (HasStateHandle())
		{
			ExitStateLock();
			result = true;
		}
		return result;
	}

	/// <summary>
	/// Enters a scope, then reports whether a state object is now available.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static bool BeginStateUse()
	{
		EnterStateScope();
		return HasStateHandle();
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void EndStateUse()
	{
		ExitStateScope();
	}

	/// <summary>
	/// Allocates 256 bytes, room for 32 eight-byte function pointers, and stores the start encoded,
	/// with begin equal to end to mark an empty list. Returns 1 only when BeginStateUse succeeds,
	/// otherwise 0 and the list stays unset.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static int _initatexit_m()
	{
		bool flag = true;
		int result = 0;
		if (BeginStateUse() == flag)
		{
			System.IntPtr intPtr = Marshal.AllocHGlobal(256);
			OnExitListBegin = (delegate*<void>*)EncodePointer(intPtr.ToPointer());
			OnExitListEnd = OnExitListBegin;
			ExitListSize = 32uL;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Same setup for the app-domain exit list, but returns 1 even when BeginStateUse reports false
	/// and nothing was allocated.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static int _initatexit_app_domain()
	{
		bool flag = true;
		if (BeginStateUse() == flag)
		{
			System.IntPtr intPtr = Marshal.AllocHGlobal(256);
			__onexitbegin_app_domain = (delegate*<void>*)EncodePointer(intPtr.ToPointer());
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32uL;
		}
		return 1;
	}

	/// <summary>
	/// Uses the ThisModule type only to reach the module that contains it.
	/// </summary>
	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// The pointer value is treated as a metadata token: it is truncated to 32 bits, resolved as a
	/// method of this module, and the method's native entry point is returned as a function
	/// pointer.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static delegate*<void*> ResolveFunctionPointer(delegate*<void*> methodToken)
	{
		System.IntPtr intPtr = GetThisModuleHandle().ResolveMethodHandle((int)(nint)methodToken).GetFunctionPointer();
		return (delegate*<void*>)intPtr.ToPointer();
	}
}
