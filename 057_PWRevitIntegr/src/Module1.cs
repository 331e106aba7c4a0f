/*
 * Collects the static members behind a set of native Windows dialog hooks in a host application:
 * P/Invoke-style declarations for Win32, COM and C runtime functions, the method bodies of hook
 * handler types that receive their object as an explicit self pointer, and small helpers that
 * drive controls by sending or posting window messages. A typical dialog handler first checks that
 * a newly seen window has particular child control IDs. It then removes the temporary hooks
 * through ResetHooks and passes the window to fqv, with the handler viewed as its HookHandlerBase.
 * Status bar hooks turn a left-button release into a plugin command while
 * RevitPlugin.Instance.CommandInProgress is raised. Hook handles are kept in static fields such as
 * cbg, cbf, cbe and bzv, and BlockEventsProcessing_Construct and _Destruct form a save-and-restore
 * pair around RevitPlugin.Instance.DoNotPerformOpenCloseEvents that must be called in matching,
 * nested order.
 */
using System;

internal partial class Module1 {
    /// <summary>
    /// FixedAddressValueType keeps each of these static value-type fields at one address for its
    /// whole lifetime, so native code can hold a pointer to it without the garbage collector moving
    /// it.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal int g_EntryPointNewed ;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal b.Progress g_fVCRTIsInitializedAND_LoadingAlreadyFinished ;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress g_fEntryPointRegistrationFinished;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal int g_ShutdownExecutionLocked  ;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal bool g_InitializerOrShutdownThreadId;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress g_fDefaultAppDomainInitialized;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal b.Progress g_fDefaultAppDomainInitializationAttempted;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal unsafe delegate*<void>* __onexitend_app_domain = null;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    static unsafe internal void* g_ExecutableHasBeenLoaded ;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal int g_ProcessingAtExitForAppDomain ;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal ulong __exit_list_size_app_domain = 0;
    [System.Runtime.CompilerServices.FixedAddressValueType]
    static internal unsafe delegate*<void>* __onexitbegin_app_domain;
    #region Runtime helpers
    /// <summary>
    /// Win32 pointer encoding pair: a value passed through EncodePointer is recovered by
    /// DecodePointer in the same process, so a stored encoded pointer must be decoded before it is
    /// used. The reliability contract declares that the call will not corrupt state and succeeds
    /// inside a constrained execution region.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("KERNEL32.dll", EntryPoint="DecodePointer", CallingConvention= System.Runtime.InteropServices.CallingConvention.Winapi)]
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Security.SecurityCritical]
    static public extern unsafe void* DecodePointer(void* _Ptr);


    /// <summary>
    /// Counterpart of DecodePointer; the encoded result is specific to the process and is not
    /// usable as an address until it is decoded again.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("KERNEL32.dll", EntryPoint="EncodePointer", CallingConvention= System.Runtime.InteropServices.CallingConvention.Winapi )]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Security.SecurityCritical]
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    public static extern unsafe void* EncodePointer(void* _Ptr) ;
    
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern uint GetCurrentThreadId() ;

    /// <summary>
    /// Passes a hook event on to the next procedure in the hook chain: p0 is the hook handle, p1
    /// the hook code, and p2 and p3 carry the wParam and lParam. The result is whatever the next
    /// hook in the chain returns.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe long CallNextHookEx(HHOOK__ * p0, int p1, ulong p2, long p3);

    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern unsafe void gxw(void* p0, ulong p1) ;


    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]

    static internal extern unsafe void delete(void* p0, ulong p1) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe HWND__ * FindWindowExW(HWND__ * p0, HWND__ * p1, char* p2, char* p3);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void gxx(sbyte* p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* memmove(void* p0, void* p1, ulong p2) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void gxy(sbyte* p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void gxz() ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* @new(ulong p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern int __CxxQueryExceptionSize() ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int __CxxDetectRethrow(void* p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void _invalid_parameter_noinfo_noreturn() ;


    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]

    static internal extern unsafe void delete(void* p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int GetWindowTextW(HWND__ * p0, char* p1, int p2);


    /// <summary>
    /// Removes a hook installed with SetWindowsHookEx and returns nonzero on success. ResetHooks,
    /// ResetPermanentHook and RemoveDdeListener ignore this result.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int UnhookWindowsHookEx(HHOOK__ * p0) ;
    /// <summary>
    /// Returns the child control with the given ID, or null when the dialog has none. The OnWindow
    /// and IsTargetDialog handlers below test several IDs this way to recognise a specific dialog
    /// before acting on it.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe HWND__ * GetDlgItem(HWND__ * p0, int p1);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int EnableWindow(HWND__ * p0, int p1);

    /// <summary>
    /// Delivers the message synchronously and returns what the target window procedure returns. The
    /// helpers below use it when they need a result, such as a combo item count or a check state,
    /// and use PostMessageW when the caller must not wait.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe long SendMessageW(HWND__ * p0, uint p1, ulong p2, long p3);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int IsWindow(HWND__ * p0) ;

    /// <summary>
    /// p1 is the show command; SaveToCentralHookHandler_OnWindow passes 0, which hides the window.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int ShowWindow(HWND__ * p0, int p1) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int GetWindowRect(HWND__ * p0, tagRECT * p1) ;
    #endregion Runtime helpers

 
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int SetWindowLongW(HWND__ * p0, int p1, int p2);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int SetWindowPos(HWND__ * p0, HWND__ * p1, int p2, int p3, int p4, int p5, uint p6) ;


    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int UpdateWindow(HWND__ * p0) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int HideCaret(HWND__ * p0);


    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void keybd_event(byte p0, byte p1, uint p2, ulong p3) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int GetMenuStringW(HMENU__ * p0, uint p1, char* p2, int p3, uint p4);

    /// <summary>
    /// Case-insensitive comparison of two wide strings: 0 when they are equal, and negative or
    /// positive by ordering otherwise.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int _wcsicmp(char* p0, char* p1);

    /// <summary>
    /// Every successful GlobalLock on a movable global handle must be balanced by one GlobalUnlock
    /// on the same handle.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int GlobalUnlock(void* p0) ;


    /// <summary>
    /// Returns a pointer to the memory block of a global handle and raises its lock count until
    /// GlobalUnlock is called.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* GlobalLock(void* p0) ;

    /// <summary>
    /// Splits the packed lParam of DDE message p0 into its two values and writes them through p2
    /// and p3.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int UnpackDDElParam(uint p0, long p1, ulong* p2, ulong * p3) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int GetDlgCtrlID(HWND__*p0) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe HWND__ * GetParent(HWND__*p0) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe HWND__ * GetWindow(HWND__*p0, uint p1) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int KillTimer(HWND__ * p0, ulong p1);
    /// <summary>
    /// Returns a pointer into the same buffer, positioned at the file name part of the path; it
    /// does not return a copy.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe char* PathFindFileNameW(char* p0);
    /// <summary>
    /// Parses the leading digits of a wide string as an integer; text that does not start with a
    /// number gives 0.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int _wtol(char* p0);

    /// <summary>
    /// Milliseconds since system start, held in 32 bits, so the value wraps after about 49.7 days;
    /// elapsed time should be taken by unsigned subtraction of two readings.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern uint GetTickCount() ;


    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int SetWindowTextW(HWND__ * p0, char* p1);

    /// <summary>
    /// Sets the opacity or colour key of a window that has WS_EX_LAYERED. p2 is the alpha, from 0
    /// for invisible to 255 for opaque, and p3 selects whether the colour key, the alpha or both
    /// apply.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int SetLayeredWindowAttributes(HWND__* p0, uint p1, byte p2, uint p3);

    /// <summary>
    /// With index -20 (GWL_EXSTYLE) this returns the extended style bits, which
    /// MakeWindowTransparent and RemoveWindowTransparency change and then write back with
    /// SetWindowLongPtrW.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe long GetWindowLongPtrW(HWND__ *p0, int p1);
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe char* ipw(char* p0, char* p1);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int GetClassNameW(HWND__ * p0, char* p1, int p2) ;

    /// <summary>
    /// Queues the message and returns at once with nonzero on success. The target window's thread
    /// handles posted messages later, in the order they were queued.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int PostMessageW(HWND__ * p0, uint p1, ulong p2, long p3) ;
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern unsafe void gxw(void* p0);


    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* gya(ulong p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int IsWindowEnabled(HWND__ * p0) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe long SetWindowLongPtrW(HWND__ * p0, int p1, long p2);
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern void gyb();


    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe HWND__ * GetForegroundWindow() ;
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern void gyc();

    /// <summary>
    /// Opens an existing structured storage file by path; p2 holds the access and sharing mode
    /// flags and the last parameter receives the IStorage interface pointer.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int StgOpenStorage(char* p0, IStorage * p1, uint p2, char**p3, uint p4, IStorage * * p5 );
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern unsafe int gyd(_RTL_CRITICAL_SECTION* p0, uint p1, uint p2);


    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern unsafe ATL.CAtlComModule*gye(ATL.CAtlComModule* p0);
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern unsafe void gyf(ATL.CAtlComModule* p0);
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern unsafe void gyg(ATL.CAtlComModule* p0);
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe  ATL.ka* gyh(ATL.ka* p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* GetProcessHeap() ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);


    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void free(void* p0) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int UnregisterClassW(char* p0, HINSTANCE__ * p1) ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int HeapDestroy(void* p0);

    /// <summary>
    /// Allocates p2 bytes from heap p0; p1 holds the allocation flags.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* HeapAlloc(void* p0, uint p1, ulong p2);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void RaiseException(uint p0, uint p1, uint p2, ulong* p3);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void AfxThrowMemoryException() ;


    /// <summary>
    /// Resizes block p2 in heap p0 to p3 bytes and returns the possibly moved block.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void * HeapReAlloc(void* p0, uint p1, void* p2, ulong p3);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe uint SysStringByteLen(char* p0) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void AfxThrowOleException(int p0);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe char* SysAllocStringByteLen(sbyte* p0, uint p1);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern uint GetLastError() ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void __ExceptionPtrDestroy(void* p0) ;

    /// <summary>
    /// Copies the VARIANT at p1 into p0 and clears p0's previous contents first.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int VariantCopy(tagVARIANT * p0, tagVARIANT * p1);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe ulong HeapSize(void*p0, uint p1, void* p2);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void __std_exception_copy(__std_exception_data*p0, __std_exception_data* p1) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void __ExceptionPtrCopy(void* p0, void* p1) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int HeapFree(void* p0, uint p1, void* p2);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void __std_exception_destroy(__std_exception_data* p0) ;
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe void* _getFiberPtrId();

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void _cexit();


    /// <summary>
    /// Suspends the calling thread for p0 milliseconds.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void Sleep(uint p0) ;

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void abort() ;
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern void __security_init_cookie() ;
    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    [System.Runtime.InteropServices.DllImport("", EntryPoint="", SetLastError=true, CallingConvention= System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    static internal extern void terminate();
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]

     [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
     static internal extern bool _Init_thread_wait(uint p0) ;
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern void _Init_thread_notify();
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern void _Init_thread_unlock();
    [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
     static internal extern void _Init_thread_lock();

    #region Hook handlers
    /// <summary>
    /// The default OnWindow for the base handler does nothing. Handler types that must react to a
    /// newly seen window supply their own version below, and each takes its object pointer as self.
    /// </summary>
    internal static unsafe void HookHandlerBase_OnWindow(PWRevitIntegr.HookHandlerBase* self, HWND__* hWnd) {
    }

    /// <summary>
    /// The default hook-message handler returns false, so it reports the message as not handled,
    /// and it never writes *result. The bool is marshaled as a single byte.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HookHandlerBase_OnHookMessage(PWRevitIntegr.HookHandlerBase* self, ulong wParam, long lParam, long* result) {
        return false;
    }

    /// <summary>
    /// Same default for window messages: every uMsg returns false, and *result is left as the
    /// caller set it.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HookHandlerBase_OnWindowMessage(PWRevitIntegr.HookHandlerBase* self, uint uMsg, ulong wParam, long lParam, long* result) {
        return false;
    }

    /// <summary>
    /// The default detach step is empty; FileDialogHookHandler_OnDetach below is also empty.
    /// </summary>
    internal static unsafe void HookHandlerBase_OnDetach(PWRevitIntegr.HookHandlerBase* self) {
    }

    /// <summary>
    /// Tears down the two temporary hooks. It passes the handles in cbg and cbf to
    /// UnhookWindowsHookEx, sets cbd and cbc to null, and logs a trace line, with no null checks.
    /// Most OnWindow handlers below call it once they have matched their dialog, and
    /// RenderSelectBackgroundDlgHookHandler_Reset calls nothing else.
    /// </summary>
    internal static unsafe void ResetHooks() {
        UnhookWindowsHookEx(cbg);
        cbd = null;
        UnhookWindowsHookEx(cbf);
        cbc = null;
        DS.Logger.WriteTrace("Hooks reset");
    }

    /// <summary>
    /// Acts only when frf accepts the window and controls 2092, 2895 and 2892 all exist. The
    /// &amp;&amp; chain short-circuits, so once one test fails no further GetDlgItem calls are
    /// made. On a match the hooks are removed first, and the window is then handed to fqv through
    /// the base-class pointer. A window that fails any test is ignored, and the hooks stay in
    /// place.
    /// </summary>
    internal static unsafe void ManageImagesHookHandler_OnWindow(PWRevitIntegr.ManageImagesHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2092) != null && GetDlgItem(hWnd, 2895) != null && GetDlgItem(hWnd, 2892) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Same pattern as ManageImagesHookHandler_OnWindow, matching on controls 2023 and 2025. A
    /// dialog with only one of the two is skipped, and the hooks stay installed.
    /// </summary>
    internal static unsafe void FamilyTypesHookHandler_OnWindow(PWRevitIntegr.FamilyTypesHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2023) != null && GetDlgItem(hWnd, 2025) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Matches on frf together with controls 2137 and 2581, then removes the hooks and hands the
    /// window to fqv, in that order.
    /// </summary>
    internal static unsafe void ProjectParametersHookHandler_OnWindow(PWRevitIntegr.ProjectParametersHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2137) != null && GetDlgItem(hWnd, 2581) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Requires all three controls, 2240, 2468 and 2193; if only two of the three are present,
    /// nothing happens.
    /// </summary>
    internal static unsafe void EditSharedParamsHookHandler_OnWindow(PWRevitIntegr.EditSharedParamsHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2240) != null && GetDlgItem(hWnd, 2468) != null && GetDlgItem(hWnd, 2193) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Unlike the other OnWindow handlers, this one makes no frf or control check and leaves the
    /// hooks installed, so fqv runs on every call.
    /// </summary>
    internal static unsafe void ExportCADTabHookHandler_OnWindow(PWRevitIntegr.ExportCADTabHookHandler* self, HWND__* hookedWindow) {
        fqv((PWRevitIntegr.HookHandlerBase*)self, hookedWindow);
    }

    /// <summary>
    /// Single-control check: frf must accept the window and control 2001 must exist.
    /// </summary>
    internal static unsafe void FillPatternsHookHandler_OnWindow(PWRevitIntegr.FillPatternsHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2001) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Matches on frf plus control 4029 alone, then removes the hooks before calling fqv.
    /// </summary>
    internal static unsafe void PropertySetHookHandler_OnWindow(PWRevitIntegr.PropertySetHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 4029) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Needs frf and four controls, 2168, 2658, 2657 and 2659, which is the most controls any
    /// handler in this group checks.
    /// </summary>
    internal static unsafe void EditingRequestHookHandler_OnWindow(PWRevitIntegr.EditingRequestHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2168) != null && GetDlgItem(hWnd, 2658) != null && GetDlgItem(hWnd, 2657) != null && GetDlgItem(hWnd, 2659) != null) {
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Handles no window messages: every message returns false, and *result is never written.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool ExportIFCWPFHookHandler_OnWindowMessage(PWRevitIntegr.ExportIFCWPFHookHandler* self, uint uMsg, ulong wParam, long lParam, long* result) {
        return false;
    }

    /// <summary>
    /// Nothing is released when a file dialog handler detaches.
    /// </summary>
    internal static unsafe void FileDialogHookHandler_OnDetach(PWRevitIntegr.FileDialogHookHandler* self) {
    }

    /// <summary>
    /// The base file-dialog test accepts any window. FileOpenHookHandler and FileLoadGRPHookHandler
    /// narrow it with their own control checks.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool FileDialogHookHandler_IsTargetDialog(PWRevitIntegr.FileDialogHookHandler* self, HWND__* hWnd) {
        return true;
    }

    /// <summary>
    /// Matches when frf accepts the window and controls 2290, 2815 and 2323 all exist.
    /// </summary>
    internal static unsafe void SaveToCentralHookHandler_OnWindow(PWRevitIntegr.SaveToCentralHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 2290) != null && GetDlgItem(hWnd, 2815) != null && GetDlgItem(hWnd, 2323) != null) {
            // Hides control 2290 with show command 0 before the hooks are removed and fqv runs, so
            // that control is already hidden while fqv works on the dialog.
            ShowWindow(GetDlgItem(hWnd, 2290), 0);
            ResetHooks();
            fqv((PWRevitIntegr.HookHandlerBase*)self, hWnd);
        }
    }

    /// <summary>
    /// Reset for this handler only removes the shared temporary hooks; it does not touch self.
    /// </summary>
    internal static unsafe void RenderSelectBackgroundDlgHookHandler_Reset(PWRevitIntegr.RenderSelectBackgroundDlgHookHandler* self) {
        ResetHooks();
    }

    /// <summary>
    /// Recognises the window by frf and controls 4060 and 4061. Instead of passing the window to
    /// fqv, it removes the hooks and answers the dialog directly.
    /// </summary>
    internal static unsafe void EditRequestMsgHookHandler_OnWindow(PWRevitIntegr.EditRequestMsgHookHandler* self, HWND__* hWnd) {
        if (frf(hWnd) && GetDlgItem(hWnd, 4060) != null && GetDlgItem(hWnd, 4061) != null) {
            ResetHooks();
            // Sends WM_COMMAND (273) with wParam 1, which puts control ID 1 (IDOK) in the low word
            // and notification code 0 in the high word, and lParam 0. SendMessageW waits until the
            // dialog procedure has handled the message.
            SendMessageW(hWnd, 273u, 1ul, 0L);
        }
    }

    /// <summary>
    /// Types a single space into control 13006 by sending WM_CHAR (258) with character code 32, and
    /// waits for the control to process it.
    /// </summary>
    internal static unsafe void FileDialogHookHandler_SendSpaceToFileName(PWRevitIntegr.FileDialogHookHandler* self, HWND__* hWnd) {
        SendMessageW(GetDlgItem(hWnd, 13006), 258u, 32ul, 0L);
    }

    /// <summary>
    /// Returns true only when controls 3601, 2275 and 2274 all exist. All three GetDlgItem calls
    /// run before the test, unlike the short-circuiting &amp;&amp; chains in the OnWindow handlers.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool FileOpenHookHandler_IsTargetDialog(PWRevitIntegr.FileOpenHookHandler* self, HWND__* hWnd) {
        HWND__* secondItem;
        HWND__* firstItem = GetDlgItem(hWnd, 2275);
        secondItem = GetDlgItem(hWnd, 2274);
        if (GetDlgItem(hWnd, 3601) != null && firstItem != null && secondItem != null) {
            return true;
        }
        return false;
    }

    /// <summary>
    /// Same three-control test, using 2604, 2622 and 2621, with every lookup made up front; any
    /// null handle gives false.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool FileLoadGRPHookHandler_IsTargetDialog(PWRevitIntegr.FileLoadGRPHookHandler* self, HWND__* hWnd) {
        HWND__* thirdItem = GetDlgItem(hWnd, 2604);
        HWND__* secondItem;
        HWND__* firstItem = GetDlgItem(hWnd, 2622);
        secondItem = GetDlgItem(hWnd, 2621);
        if (thirdItem != null && firstItem != null && secondItem != null) {
            return true;
        }
        return false;
    }
    #endregion Hook handlers

    #region Status bar hooks
    /// <summary>
    /// Acts only while DocStorage.Instance.IntegrationEnabled is set; otherwise it returns false,
    /// as the base handler does.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool StatusBarWorksetsHook_OnMessage(PWRevitIntegr.StatusBarWorksetsHook* self, uint uMsg, ulong wParam, long lParam, long* result) {
        if (!DS.DocStorage.Instance.IntegrationEnabled) {
            return false;
        }
        // 514 is WM_LBUTTONUP, so the command runs when the mouse button is released over the
        // item, and returning true marks the message as handled without writing *result. Any other
        // message returns false.
        if (514u == uMsg) {
            // CommandInProgress is set to true only while Execute runs on a new Worksets instance,
            // and is cleared straight after it.
            PWRevitIntegr.RevitPlugin.Instance.CommandInProgress = true;
            new PWRevitIntegr.Worksets().Execute();
            PWRevitIntegr.RevitPlugin.Instance.CommandInProgress = false;
            return true;
        }
        return false;
    }

    /// <summary>
    /// Same structure as StatusBarWorksetsHook_OnMessage, except that a button release runs an
    /// EditingRequests command.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool StatusBarEditRequestHook_OnMessage(PWRevitIntegr.StatusBarEditRequestHook* self, uint uMsg, ulong wParam, long lParam, long* result) {
        if (!DS.DocStorage.Instance.IntegrationEnabled) {
            return false;
        }
        if (514u == uMsg) {
            PWRevitIntegr.RevitPlugin.Instance.CommandInProgress = true;
            new PWRevitIntegr.EditingRequests().Execute();
            PWRevitIntegr.RevitPlugin.Instance.CommandInProgress = false;
            return true;
        }
        return false;
    }

    /// <summary>
    /// A fixed item ID for this hook.
    /// </summary>
    internal static unsafe int StatusBarEditRequestHook_GetItemId(PWRevitIntegr.StatusBarEditRequestHook* self) {
        return 752;
    }

    /// <summary>
    /// A fixed item ID for the worksets hook.
    /// </summary>
    internal static unsafe int StatusBarWorksetsHook_GetItemId(PWRevitIntegr.StatusBarWorksetsHook* self) {
        return 33460;
    }

    /// <summary>
    /// The base returns -1; the two derived hooks above return 752 and 33460.
    /// </summary>
    internal static unsafe int StatusBarItemHook_GetItemId(PWRevitIntegr.StatusBarItemHook* self) {
        return -1;
    }

    /// <summary>
    /// Unhooks cbe, sets cbb to null, then logs. It has no null check, so it does the same three
    /// steps on every call.
    /// </summary>
    internal static unsafe void ResetPermanentHook() {
        UnhookWindowsHookEx(cbe);
        cbb = null;
        DS.Logger.WriteTrace("Permanent Hook is reset");
    }

    /// <summary>
    /// Unlike ResetPermanentHook, this checks bzv first. After the first call bzv is null, so a
    /// repeated call neither unhooks nor logs.
    /// </summary>
    internal static unsafe void RemoveDdeListener() {
        if (bzv != null) {
            UnhookWindowsHookEx(bzv);
            bzv = null;
            DS.Logger.WriteTrace("DDE listener is removed");
        }
    }
    #endregion Status bar hooks

    #region Window helpers
    /// <summary>
    /// Thin wrapper over SendMessageW, with the same arguments and the same result.
    /// </summary>
    internal static unsafe long SendMessage(HWND__* hWnd, uint Msg, ulong wParam, long lParam) {
        return SendMessageW(hWnd, Msg, wParam, lParam);
    }

    /// <summary>
    /// Thin wrapper over GetClassNameW. nMaxCount is the buffer size in characters, and the return
    /// value is the number of characters copied.
    /// </summary>
    internal static unsafe int GetClassName(HWND__* hWnd, char* lpClassName, int nMaxCount) {
        return GetClassNameW(hWnd, lpClassName, nMaxCount);
    }

    /// <summary>
    /// Selects item iItem in a combo box using posted messages only, so it returns before the combo
    /// has processed any of them. It clamps the index, sets the selection, and posts one WM_COMMAND
    /// to the parent before and one after a pair of arrow-key presses that move the selection away
    /// and back.
    /// </summary>
    internal static unsafe void PostSelectComboItem(HWND__* hWnd, HWND__* hCombo, int iItem) {
        // 326 is CB_GETCOUNT. It is sent rather than posted because the count is needed right
        // here.
        long count = SendMessageW(hCombo, 326u, 0ul, 0L);
        // Clamps an index past the end to the last item: with 5 items and iItem 7, the test 5 < 8
        // holds, so iItem becomes 4. With an empty list, iItem becomes -1.
        if ((int)count < iItem + 1) {
            iItem = (int)(count - 1L);
        }
        // 334 is CB_SETCURSEL, called with the clamped index.
        PostMessageW(hCombo, 334u, (ulong)iItem, 0L);
        // WM_COMMAND to the parent window, with hCombo as lParam. The two wParam values used in
        // this method differ only in the low word, 3 here and 4 at the end, and share the high
        // word 13016.
        PostMessageW(hWnd, 273u, 853016579ul, (long)hCombo);
        // 256 and 257 are WM_KEYDOWN and WM_KEYUP; 40 and 38 are the down and up arrow keys. Each
        // lParam has repeat count 1 in its low word and the key's scan code above it. For an item
        // other than the last, Down then Up ends on iItem again: from item 2 of 5 it goes to 3 and
        // back to 2. For the last item Down could not move, so Up comes first: from 4 of 5 it goes
        // to 3 and back to 4.
        if (iItem != count - 1L) {
            PostMessageW(hCombo, 256u, 40ul, 1376257L);
            PostMessageW(hCombo, 257u, 40ul, 1376257L);
            PostMessageW(hCombo, 256u, 38ul, 1343489L);
            PostMessageW(hCombo, 257u, 38ul, 1343489L);
        } else {
            PostMessageW(hCombo, 256u, 38ul, 1343489L);
            PostMessageW(hCombo, 257u, 38ul, 1343489L);
            PostMessageW(hCombo, 256u, 40ul, 1376257L);
            PostMessageW(hCombo, 257u, 40ul, 1376257L);
        }
        // Second WM_COMMAND to the parent, posted after the key messages so that it is queued
        // behind them.
        PostMessageW(hWnd, 273u, 853016580ul, (long)hCombo);
    }

    /// <summary>
    /// Synchronous counterpart of PostSelectComboItem. Every message is sent, so the combo has
    /// processed all of them by the time this returns. iItem is not clamped, and no WM_COMMAND goes
    /// to the parent.
    /// </summary>
    internal static unsafe void SendSelectComboItem(HWND__* hWnd, HWND__* hCombo, int iItem) {
        SendMessageW(hCombo, 334u, (ulong)iItem, 0L);
        // The item count is read after CB_SETCURSEL. The same Down/Up or Up/Down order as in
        // PostSelectComboItem brings the combo back to iItem after two keyboard moves.
        if (iItem != SendMessageW(hCombo, 326u, 0ul, 0L) - 1L) {
            SendMessageW(hCombo, 256u, 40ul, 1376257L);
            SendMessageW(hCombo, 257u, 40ul, 1376257L);
            SendMessageW(hCombo, 256u, 38ul, 1343489L);
            SendMessageW(hCombo, 257u, 38ul, 1343489L);
        } else {
            SendMessageW(hCombo, 256u, 38ul, 1343489L);
            SendMessageW(hCombo, 257u, 38ul, 1343489L);
            SendMessageW(hCombo, 256u, 40ul, 1376257L);
            SendMessageW(hCombo, 257u, 40ul, 1376257L);
        }
    }

    /// <summary>
    /// Brings a check box to bState by simulating a space-bar press, and only when its current
    /// state differs from bState; it never sets the state directly.
    /// </summary>
    internal static unsafe void SetCheckBoxState(HWND__* hChkBox, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bState) {
        int isUnchecked;
        // 240 is BM_GETCHECK. Only a result of 1 counts as checked, so an indeterminate result of
        // 2 is treated as unchecked.
        if (1L == SendMessageW(hChkBox, 240u, 0ul, 0L)) {
            isUnchecked = 0;
        } else {
            isUnchecked = 1;
        }
        // Toggles only on a mismatch: a checked box (isUnchecked 0) with bState false gives 0 ==
        // 0, and an unchecked box (1) with bState true gives 1 == 1. When the states already
        // match, nothing is posted.
        if (isUnchecked == (bState ? 1 : 0)) {
            // The posted sequence is WM_SETFOCUS (7), then space (32) key down and key up with
            // repeat count 1 in lParam, then WM_KILLFOCUS (8). All are posted, so the new state is
            // not yet in place when the method returns.
            PostMessageW(hChkBox, 7u, 0ul, 0L);
            PostMessageW(hChkBox, 256u, 32ul, 233473L);
            PostMessageW(hChkBox, 257u, 32ul, 233473L);
            PostMessageW(hChkBox, 8u, 0ul, 0L);
        }
    }

    /// <summary>
    /// Makes a window fully transparent while leaving it shown.
    /// </summary>
    internal static unsafe void MakeWindowTransparent(HWND__* hWnd) {
        // Adds WS_EX_LAYERED (524288, which is 0x80000) to the extended style read from index -20,
        // using a bitwise OR so every other style bit is kept.
        SetWindowLongPtrW(hWnd, -20, GetWindowLongPtrW(hWnd, -20) | 524288L);
        // Flag 2 (LWA_ALPHA) applies the alpha argument, here 0, so the window is drawn fully
        // transparent; the colour key argument 0 is not used under this flag.
        SetLayeredWindowAttributes(hWnd, 0u, 0, 2u);
    }

    internal static unsafe void RemoveWindowTransparency(HWND__* hWnd) {
        // -524289 equals ~524288, so the AND clears only WS_EX_LAYERED and keeps the other
        // extended style bits. The layered attributes are not reset separately.
        SetWindowLongPtrW(hWnd, -20, GetWindowLongPtrW(hWnd, -20) & -524289L);
    }
    #endregion Window helpers

    #region Plugin state
    /// <summary>
    /// Stores the flag in cay; GetRunLocal returns whatever value was stored last.
    /// </summary>
    internal static void SetRunLocal([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bRunLocal) {
        cay = bRunLocal;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool GetRunLocal() {
        return cay;
    }

    /// <summary>
    /// Guard constructor: the first byte of the BlockEventsProcessing object keeps the previous
    /// value of DoNotPerformOpenCloseEvents, and the flag is then forced to true. It returns self,
    /// as a native constructor does.
    /// </summary>
    internal static unsafe PWRevitIntegr.BlockEventsProcessing* BlockEventsProcessing_Construct(PWRevitIntegr.BlockEventsProcessing* self) {
        *(bool*)self = PWRevitIntegr.RevitPlugin.Instance.DoNotPerformOpenCloseEvents;
        PWRevitIntegr.RevitPlugin.Instance.DoNotPerformOpenCloseEvents = true;
        return self;
    }

    /// <summary>
    /// Restores the value saved by the matching construct call instead of setting false. Nested
    /// guards unwind correctly when destroyed in reverse order: the outer guard saves false and
    /// sets true, the inner saves true, the inner destruct restores true, and the outer destruct
    /// restores false. Destroying them out of order leaves the flag with the wrong value.
    /// </summary>
    internal static unsafe void BlockEventsProcessing_Destruct(PWRevitIntegr.BlockEventsProcessing* self) {
        PWRevitIntegr.RevitPlugin.Instance.DoNotPerformOpenCloseEvents = *(bool*)self;
    }

    /// <summary>
    /// Copies the null-terminated UTF-16 text at Value into a managed string and returns
    /// DocStorage.Instance's PermRes answer for it unchanged.
    /// </summary>
    internal static unsafe PermRes HandleBeforeDatFilesModified(char* Value) {
        return DS.DocStorage.Instance.HandleBeforeDatFilesModified(new string(Value));
    }
    #endregion Plugin state
}
