/*
 * Bridges a native logging interface to managed Bentley.Logging loggers. getOrCreateLogger creates
 * a managed logger for a namespace and allocates a small block with malloc. initializeLogger
 * stores a GCHandle to the logger in that block, and the block is handed back to native code as
 * the provider context. Later calls to isSeverityEnabled and logMessages cast that context back
 * and recover the managed logger through retrieveManagedLogger. They translate the native severity
 * to the managed one before forwarding the call.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Bentley.NativeLogging.Provider;

[assembly: AssemblyVersion("2.0.0.0")]

internal class Module1
{
    #region Imports

    [SuppressUnmanagedCodeSecurity()]
    [MethodImplAttribute(MethodImplOptions.Unmanaged)]
    [DllImport("libc", SetLastError=true, EntryPoint="free", CallingConvention=CallingConvention.Cdecl)]
    public unsafe extern static void delete(void* memory);

    /// <summary>
    /// Binds to the C runtime malloc; the returned memory is uninitialized and may be null.
    /// </summary>
    [SuppressUnmanagedCodeSecurity()]
    [MethodImplAttribute(MethodImplOptions.Unmanaged)]
    [DllImport("libc", SetLastError=true, EntryPoint="malloc", CallingConvention=CallingConvention.Cdecl)]
    public unsafe extern static void* @new(uint size);

    /// <summary>
    /// Imports a native factory that takes a namespace string and returns a native ILogger pointer.
    /// </summary>
    [SuppressUnmanagedCodeSecurity()]
    [MethodImplAttribute(MethodImplOptions.Unmanaged)]
    [DllImport("Bentley.Utilities.Internal.Logging.Impl", SetLastError=true, EntryPoint="bentleyLoggerConstruct", CallingConvention=CallingConvention.StdCall)]
    public unsafe extern static Bentley.NativeLogging.ILogger* bentleyLoggerConstruct(char* nameSpace);

    #endregion

    #region Methods

    /// <summary>
    /// Maps managed severities to native ones by name. Any value not listed, including trace or an
    /// out-of-range enum value, falls through to LOG_TRACE. For example, LOG_WARNING gives
    /// LOG_WARNING and (SEVERITY)99 gives LOG_TRACE.
    /// </summary>
    internal static Bentley.NativeLogging.SEVERITY translateSeverity(Bentley.Logging.SEVERITY sev)
    {
        switch(sev)
        {
            case Bentley.Logging.SEVERITY.LOG_FATAL:
                return Bentley.NativeLogging.SEVERITY.LOG_FATAL;
            case Bentley.Logging.SEVERITY.LOG_ERROR:
                return Bentley.NativeLogging.SEVERITY.LOG_ERROR;
            case Bentley.Logging.SEVERITY.LOG_WARNING:
                return Bentley.NativeLogging.SEVERITY.LOG_WARNING;
            case Bentley.Logging.SEVERITY.LOG_INFO:
                return Bentley.NativeLogging.SEVERITY.LOG_INFO;
            case Bentley.Logging.SEVERITY.LOG_DEBUG:
                return Bentley.NativeLogging.SEVERITY.LOG_DEBUG;
            default:
                return Bentley.NativeLogging.SEVERITY.LOG_TRACE;
        }
    }

    /// <summary>
    /// Treats the raw context memory as a LoggerHandle and writes the logger's GCHandle into it. It
    /// returns the same pointer so the caller can assign the result directly.
    /// </summary>
    internal static unsafe Bentley.NativeLogging.Provider.ManagedInteropProviderContext* s_provContextConstruct(Bentley.NativeLogging.Provider.ManagedInteropProviderContext* provContext, Bentley.Logging.ILogger logger)
    {
        initializeLogger((LoggerHandle*) provContext, logger);
        return provContext;
    }

    /// <summary>
    /// Mirror of the other overload, with the same LOG_TRACE fallback for unlisted values.
    /// </summary>
    internal static Bentley.Logging.SEVERITY translateSeverity(Bentley.NativeLogging.SEVERITY sev)
    {
        switch(sev)
        {
            case Bentley.NativeLogging.SEVERITY.LOG_FATAL:
                return Bentley.Logging.SEVERITY.LOG_FATAL;
            case Bentley.NativeLogging.SEVERITY.LOG_ERROR:
                return Bentley.Logging.SEVERITY.LOG_ERROR;
            case Bentley.NativeLogging.SEVERITY.LOG_WARNING:
                return Bentley.Logging.SEVERITY.LOG_WARNING;
            case Bentley.NativeLogging.SEVERITY.LOG_INFO:
                return Bentley.Logging.SEVERITY.LOG_INFO;
            case Bentley.NativeLogging.SEVERITY.LOG_DEBUG:
                return Bentley.Logging.SEVERITY.LOG_DEBUG;
            default:
                return Bentley.Logging.SEVERITY.LOG_TRACE;
        }
    }

    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_initializeProvider(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this)
    {
        return 0;
    }

    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_uninitializeProvider(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this)
    {
        return 0;
    }

    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_setProviderAttribute(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, char* attribName, char* attribValue)
    {
        return 0;
    }

    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_setProviderAttribute(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, char* attribName, char* attribValue, uint valueSize)
    {
        return 0;
    }

    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_isEnabled(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, char* _namespace, Bentley.NativeLogging.SEVERITY severity)
    {
        return 0;
    }

    /// <summary>
    /// Creates the managed logger from the null-terminated native namespace string, then wraps it
    /// in a malloc block. The block address goes to *ppContext and the method returns 0. If malloc
    /// returns null, *ppContext is set to null.
    /// </summary>
    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_getOrCreateLogger(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, char* nameSpace, Bentley.NativeLogging.Provider.ILogProviderContext** ppContext)
    {
        Bentley.NativeLogging.Provider.ManagedInteropProviderContext* context;
        Bentley.NativeLogging.Provider.ManagedInteropProviderContext* result;
        Bentley.Logging.ILogger logger = Bentley.Logging.LoggerFactory.createLogger(new string(nameSpace));
        // Four bytes hold the 32-bit handle value that initializeLogger writes into the block.
        context = (Bentley.NativeLogging.Provider.ManagedInteropProviderContext*)@new(4);
        // Becomes true only after construction completes, so an exception from
        // s_provContextConstruct (for example from GCHandle.Alloc) leaves it false.
        bool constructed = false;

        try
        {
            if (null != context)
                result = s_provContextConstruct(context, logger);
            else
                result = null;

            constructed = true;
        }
        finally
        {
            // The block is freed only on the exception path; on success its ownership passes to
            // the caller through *ppContext.
            if (!constructed)
                delete((void*)context);
        }

        *ppContext = (Bentley.NativeLogging.Provider.ILogProviderContext*)result;
        return 0;
    }

    internal static unsafe int Bentley_NativeLogging_Provider_ManagedInteropProvider_destroyLogger(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, Bentley.NativeLogging.Provider.ILogProviderContext* pContext)
    {
        return 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool Bentley_NativeLogging_Provider_ManagedInteropProvider_isSeverityEnabled(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, Bentley.NativeLogging.Provider.ILogProviderContext* pContext, Bentley.NativeLogging.SEVERITY sev)
    {
        // pContext must be a context returned by getOrCreateLogger, because its first four bytes
        // are read back as a GCHandle.
        LoggerHandle* handle = (LoggerHandle*)pContext;
        Bentley.Logging.ILogger logger = retrieveManagedLogger(handle);

        // The native severity is translated first, so native LOG_INFO is checked as managed
        // LOG_INFO.
        return logger.isSeverityEnabled(translateSeverity(sev));
    }

    internal static unsafe void Bentley_NativeLogging_Provider_ManagedInteropProvider_logMessages(Bentley.NativeLogging.Provider.ManagedInteropProvider* _this, Bentley.NativeLogging.Provider.ILogProviderContext* pContext, Bentley.NativeLogging.SEVERITY sev, char* msg)
    {
        LoggerHandle* handle = (LoggerHandle*)pContext;
        Bentley.Logging.ILogger logger = retrieveManagedLogger(handle);

        // The message is copied into a managed string, which reads msg up to its terminating null
        // character.
        logger.message(translateSeverity(sev), new string(msg));
    }

    internal static unsafe LoggerHandle* initializeLogger(LoggerHandle* pContext, Bentley.Logging.ILogger pILogger)
    {
        // The GCHandle keeps the managed logger reachable while only native memory refers to it,
        // until the handle is freed.
        System.IntPtr handle = (System.IntPtr)GCHandle.Alloc(pILogger);

        *(int*)pContext = handle.ToInt32();
        return pContext;
    }

    internal static unsafe Bentley.Logging.ILogger retrieveManagedLogger(LoggerHandle* pContext)
    {
        // Rebuilds the IntPtr from the stored 32-bit value and converts it back to the GCHandle
        // created by initializeLogger.
        System.IntPtr pointer = new System.IntPtr(*(int*)pContext);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)pointer;

        // Target is the logger that initializeLogger stored, so the cast back to ILogger matches
        // what was put in.
        return (Bentley.Logging.ILogger)handle.Target;
    }

    #endregion
}
