/*
 * Binds the native logging library's exported entry points and supplies static thunks that a
 * native LogProviderProxy calls into. Each thunk reads the proxy's ProxyHandle at byte offset 4
 * and turns it into the GCHandle that keeps a managed LogProviderBase reachable. It then forwards
 * the call, converting char* strings to string and the native SEVERITY to the managed enum. Null
 * string arguments are rejected with status 22 before the provider is touched, and FreeProxyHandle
 * ends the link between proxy and provider.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using System.Runtime.CompilerServices;

internal unsafe class Module1
{
  /// <summary>
  /// Every import uses stdcall with SetLastError, so Marshal.GetLastWin32Error can read the native
  /// error code right after a call returns.
  /// </summary>
  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "CreateLogger2", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern Bentley.ProjectWise.Logging.ILogger* CreateLogger2(char* nameSpace);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "GetLogger", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern Bentley.ProjectWise.Logging.ILogger* GetLogger(char* nameSpace);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "DestroyUncachedLogger", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int DestroyUncachedLogger(Bentley.ProjectWise.Logging.ILogger* logger);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "ReleaseLogger", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ReleaseLogger(Bentley.ProjectWise.Logging.ILogger* logger);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "ActivateCustomProvider", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ActivateCustomProvider(Bentley.ProjectWise.Logging.ILogProvider* provider);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "ActivateProvider", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ActivateProvider(Bentley.ProjectWise.Logging.LoggingProviderType type, uint flags);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "LoggerExists", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int LoggerExists(char* nameSpace);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "DeactivateProvider", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int DeactivateProvider();

  /// <summary>
  /// U1 marshals the native result as a one-byte boolean rather than the default four-byte BOOL.
  /// </summary>
  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "IsInitialized", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  [return: MarshalAs(UnmanagedType.U1)]
  internal static extern bool IsInitialized();

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "CompareNames", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int CompareNames(char* A_0, char* A_1);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "CopyNameBounded", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int CopyNameBounded(char* A_0, char* A_1, uint A_2);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "SetLoggerSeverity", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int SetLoggerSeverity(char* nameSpace, Bentley.ProjectWise.Logging.SEVERITY severity);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "SetMaxMessageSize", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern uint SetMaxMessageSize(uint size);

  internal static int InitializeProxy(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t)
  {
    // The ProxyHandle sits 4 bytes past the start of the proxy, and each thunk repeats this
    // offset, so a change to the native proxy layout must be made in all of them.
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).Initialize();
  }

  internal static int UninitializeProxy(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t)
  {
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).Uninitialize();
  }

  internal static int CreateProxyLogger(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, char* nameSpace, Bentley.ProjectWise.Logging.ILogProviderContext** ppContext)
  {
    // A null nameSpace returns 22 and leaves *ppContext unwritten.
    if (IntPtr.Zero != (IntPtr) (void*) nameSpace)
    {
      int status;
      // context starts at zero and the provider fills it through ref. It is written back through
      // ppContext only when status is 0, so a provider returning 5 makes this method return 5 with
      // the caller's slot unchanged.
      IntPtr context = new IntPtr(0);
      status = GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).CreateLogger(new string(nameSpace), ref context);
      if (0 != status)
        return status;
      *ppContext = (Bentley.ProjectWise.Logging.ILogProviderContext*) context.ToPointer();
      return 0;
    }
    return 22;
  }

  internal static int DestroyProxyLogger(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, Bentley.ProjectWise.Logging.ILogProviderContext* pContext)
  {
    // The native context pointer is wrapped as an IntPtr with the same address, and the provider
    // receives that value.
    IntPtr context = new IntPtr((void*) pContext);
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).DestroyLogger(context);
  }

  internal static void LogProxyMessage(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, Bentley.ProjectWise.Logging.ILogProviderContext* pContext, Bentley.ProjectWise.Logging.SEVERITY severity, char* msg)
  {
    // A null message is dropped silently, since this method has no status to report it with.
    if (IntPtr.Zero == (IntPtr) (void*) msg)
      return;
    IntPtr context = new IntPtr((void*) pContext);
    // The native SEVERITY is cast numerically to the managed enum, so both enums must keep the
    // same underlying values for every level.
    GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).LogMessage(context, (Bentley.ProjectWise.Logging.Managed.SEVERITY) severity, new string(msg));
  }

  internal static int SetProxyOption(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, char* attribName, char* attribValue)
  {
    // Both name and value must be non-null, and either one being null returns 22 without reaching
    // the provider.
    if (IntPtr.Zero != (IntPtr) (void*) attribName && IntPtr.Zero != (IntPtr) (void*) attribValue)
      return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).SetOption(new string(attribName), new string(attribValue));
    return 22;
  }

  internal static int SetProxySeverity(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, char* nameSpace, Bentley.ProjectWise.Logging.SEVERITY severity)
  {
    // Only nameSpace is checked, and the severity is converted by the same numeric cast as in
    // LogProxyMessage.
    if (IntPtr.Zero != (IntPtr) (void*) nameSpace)
      return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).SetSeverity(new string(nameSpace), (Bentley.ProjectWise.Logging.Managed.SEVERITY) severity);
    return 22;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static bool IsProxySeverityEnabled(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, Bentley.ProjectWise.Logging.ILogProviderContext* pContext, Bentley.ProjectWise.Logging.SEVERITY severity)
  {
    // pContext is not checked, so a null context reaches the provider as IntPtr.Zero.
    IntPtr context = new IntPtr((void*) pContext);
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).IsSeverityEnabled(context, (Bentley.ProjectWise.Logging.Managed.SEVERITY) severity);
  }

  [SecuritySafeCritical]
  internal static Bentley.ProjectWise.Logging.Managed.LogProviderBase GetProxyProvider(ProxyHandle* t)
  {
    // Only 32 bits are read from the slot and widened into an IntPtr, so the stored handle value
    // must fit in an int.
    IntPtr handle = new IntPtr(*(int*) (void*) t);
    // Converting a zero IntPtr to a GCHandle throws InvalidOperationException, so a slot cleared
    // by FreeProxyHandle makes every thunk throw here.
    GCHandle gcHandle = (GCHandle) handle;
    // Target is cast to LogProviderBase, so a handle whose target is any other type throws
    // InvalidCastException.
    return (Bentley.ProjectWise.Logging.Managed.LogProviderBase) gcHandle.Target;
  }

  [DebuggerStepThrough]
  [SecurityCritical]
  internal static void FreeProxyHandle(ProxyHandle* t)
  {
    IntPtr handle = new IntPtr(*(int*) (void*) t);
    GCHandle gcHandle = (GCHandle) handle;
    // Freeing drops the handle's hold on the provider, letting the collector reclaim it once
    // nothing else references it. The slot is zeroed afterward so later calls fail in the cast
    // instead of reading a freed handle value.
    gcHandle.Free();
    *(int*) t = 0;
  }
}
