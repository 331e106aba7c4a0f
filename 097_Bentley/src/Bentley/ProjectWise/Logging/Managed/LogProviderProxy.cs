using System;
using System.Runtime.InteropServices;
using Legacy = Bentley.ProjectWise.Logging;

/// <summary>
/// The managed provider's handle as the native proxy holds it (the value of a GCHandle).
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal struct ProxyHandle
{
    public int Value;
}

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// The native imports of the logging library, under the name the wrappers call them by.
    /// </summary>
    internal class NativeLogging : Module1
    {
    }

    /// <summary>
    /// The native ILogProvider through which the logging library reaches a managed LogProviderBase: its handle
    /// at offset 4 (where Module1's thunks read it), then the table of the thunks.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal unsafe struct LogProviderProxy
    {
        public int Reserved;
        public ProxyHandle Handle;
        public IntPtr* Vtbl;

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int ProviderCall(LogProviderProxy* t);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int CreateLoggerCall(LogProviderProxy* t, char* nameSpace, Legacy::ILogProviderContext** ppContext);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int DestroyLoggerCall(LogProviderProxy* t, Legacy::ILogProviderContext* pContext);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate void LogMessageCall(LogProviderProxy* t, Legacy::ILogProviderContext* pContext, Legacy::SEVERITY severity, char* msg);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int SetOptionCall(LogProviderProxy* t, char* attribName, char* attribValue);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int SetSeverityCall(LogProviderProxy* t, char* nameSpace, Legacy::SEVERITY severity);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        [return: MarshalAs(UnmanagedType.U1)]
        private delegate bool IsSeverityEnabledCall(LogProviderProxy* t, Legacy::ILogProviderContext* pContext, Legacy::SEVERITY severity);

        // The thunks stay referenced for the life of the process: native code calls them through Vtbl.
        private static readonly Delegate[] s_thunks =
        {
            new ProviderCall(Module1.InitializeProxy),
            new ProviderCall(Module1.UninitializeProxy),
            new CreateLoggerCall(Module1.CreateProxyLogger),
            new DestroyLoggerCall(Module1.DestroyProxyLogger),
            new LogMessageCall(Module1.LogProxyMessage),
            new SetOptionCall(Module1.SetProxyOption),
            new SetSeverityCall(Module1.SetProxySeverity),
            new IsSeverityEnabledCall(Module1.IsProxySeverityEnabled),
        };

        private static readonly IntPtr* s_vtbl = CreateVtbl();

        private static IntPtr* CreateVtbl()
        {
            IntPtr* vtbl = (IntPtr*)Marshal.AllocHGlobal(IntPtr.Size * s_thunks.Length);
            for (int i = 0; i < s_thunks.Length; i++)
                vtbl[i] = Marshal.GetFunctionPointerForDelegate(s_thunks[i]);
            return vtbl;
        }

        /// <summary>
        /// A proxy in native memory for the provider, holding a handle to it.
        /// </summary>
        public static LogProviderProxy* Create(LogProviderBase provider)
        {
            LogProviderProxy* proxy = (LogProviderProxy*)Marshal.AllocHGlobal(sizeof(LogProviderProxy));
            proxy->Reserved = 0;
            proxy->Handle.Value = GCHandle.ToIntPtr(GCHandle.Alloc(provider)).ToInt32();
            proxy->Vtbl = s_vtbl;
            return proxy;
        }

        /// <summary>
        /// Frees the provider's handle and the proxy.
        /// </summary>
        public static void Destroy(LogProviderProxy* proxy)
        {
            Module1.FreeProxyHandle(&proxy->Handle);
            Marshal.FreeHGlobal((IntPtr)proxy);
        }
    }

    public abstract partial class LogProviderBase
    {
        protected unsafe LogProviderBase()
        {
            m_pProviderProxy = LogProviderProxy.Create(this);
        }

        private unsafe void unmanaged_dispose()
        {
            if (m_pProviderProxy != null)
            {
                LogProviderProxy.Destroy(m_pProviderProxy);
                m_pProviderProxy = null;
            }
        }
    }
}
