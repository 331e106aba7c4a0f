using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using System.Runtime.CompilerServices;

internal unsafe class Module1
{
  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "CreateLogger2", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern Bentley.ProjectWise.Logging.ILogger* CreateLogger2(char* A_0);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "GetLogger", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern Bentley.ProjectWise.Logging.ILogger* GetLogger(char* A_0);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "DestroyUncachedLogger", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ReleaseLogger(Bentley.ProjectWise.Logging.ILogger* A_0);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "ReleaseLogger", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ReferenceLogger(Bentley.ProjectWise.Logging.ILogger* A_0);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "ActivateCustomProvider", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ProviderRefCount(Bentley.ProjectWise.Logging.ILogProvider* A_0);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "ActivateProvider", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int ConfigureProvider(Bentley.ProjectWise.Logging.LoggingProviderType A_0, uint A_1);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "LoggerExists", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int LoggerExists(char* A_0);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "DeactivateProvider", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern int GetLastStatus();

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
  internal static extern int SetLoggerSeverity(char* A_0, Bentley.ProjectWise.Logging.SEVERITY A_1);

  [DllImport("Bentley.Utilities.Internal.Logging.Impl", EntryPoint = "SetMaxMessageSize", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
  [MethodImpl(MethodImplOptions.Unmanaged)]
  [SuppressUnmanagedCodeSecurity]
  internal static extern uint ConvertWin32Error(uint A_0);

  internal static int InitializeProxy(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t)
  {
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).Initialize();
  }

  internal static int UninitializeProxy(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t)
  {
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).Uninitialize();
  }

  internal static int CreateProxyLogger(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, char* nameSpace, Bentley.ProjectWise.Logging.ILogProviderContext** ppContext)
  {
    if (IntPtr.Zero != (IntPtr) (void*) nameSpace)
    {
      int num;
      IntPtr zero = new IntPtr(0);
      num = GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).CreateLogger(new string(nameSpace), ref zero);
      if (0 != num)
        return num;
      *ppContext = (Bentley.ProjectWise.Logging.ILogProviderContext*) zero.ToPointer();
      return 0;
    }
    return 22;
  }

  internal static int DestroyProxyLogger(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, Bentley.ProjectWise.Logging.ILogProviderContext* pContext)
  {
    IntPtr num = new IntPtr((void*) pContext);
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).DestroyLogger(num);
  }

  internal static void LogProxyMessage(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, Bentley.ProjectWise.Logging.ILogProviderContext* pContext, Bentley.ProjectWise.Logging.SEVERITY severity, char* msg)
  {
    if (IntPtr.Zero == (IntPtr) (void*) msg)
      return;
    IntPtr num = new IntPtr((void*) pContext);
    GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).LogMessage(num, (Bentley.ProjectWise.Logging.Managed.SEVERITY) severity, new string(msg));
  }

  internal static int SetProxyOption(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, char* attribName, char* attribValue)
  {
    if (IntPtr.Zero != (IntPtr) (void*) attribName && IntPtr.Zero != (IntPtr) (void*) attribValue)
      return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).SetOption(new string(attribName), new string(attribValue));
    return 22;
  }

  internal static int SetProxySeverity(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, char* nameSpace, Bentley.ProjectWise.Logging.SEVERITY severity)
  {
    if (IntPtr.Zero != (IntPtr) (void*) nameSpace)
      return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).SetSeverity(new string(nameSpace), (Bentley.ProjectWise.Logging.Managed.SEVERITY) severity);
    return 22;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static bool IsProxySeverityEnabled(Bentley.ProjectWise.Logging.Managed.LogProviderProxy* t, Bentley.ProjectWise.Logging.ILogProviderContext* pContext, Bentley.ProjectWise.Logging.SEVERITY severity)
  {
    IntPtr num = new IntPtr((void*) pContext);
    return GetProxyProvider((ProxyHandle*) ((byte*) t + 4)).IsSeverityEnabled(num, (Bentley.ProjectWise.Logging.Managed.SEVERITY) severity);
  }

  [SecuritySafeCritical]
  internal static Bentley.ProjectWise.Logging.Managed.LogProviderBase GetProxyProvider(ProxyHandle* t)
  {
    IntPtr num = new IntPtr(*(int*) (void*) t);
    GCHandle gcHandle = (GCHandle) num;
    return (Bentley.ProjectWise.Logging.Managed.LogProviderBase) gcHandle.Target;
  }

  [DebuggerStepThrough]
  [SecurityCritical]
  internal static void FreeProxyHandle(ProxyHandle* t)
  {
    IntPtr num = new IntPtr(*(int*) (void*) t);
    GCHandle gcHandle = (GCHandle) num;
    gcHandle.Free();
    *(int*) t = 0;
  }
}
