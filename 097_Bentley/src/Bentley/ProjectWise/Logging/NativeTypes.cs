using System;
using System.Runtime.InteropServices;

// The native logging library's types, as the managed wrappers see them (their C++ definitions were not shipped).
// Their layout is the one of the native stand-in, stubs/native/Bentley.Utilities.Internal.Logging.Impl.
namespace Bentley.ProjectWise.Logging
{
    /// <summary>
    /// A native logger: a table of its functions comes first.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal unsafe struct ILogger
    {
        public ILoggerVtbl* Vtbl;
    }

    /// <summary>
    /// The functions of a native logger.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct ILoggerVtbl
    {
        public IntPtr IsSeverityEnabled;
        public IntPtr Message;
    }

    /// <summary>
    /// A native back-end logging provider; a managed one is reached through a LogProviderProxy.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct ILogProvider
    {
    }

    /// <summary>
    /// What a provider keeps for one of its loggers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct ILogProviderContext
    {
    }

    internal enum LoggingProviderType
    {
        NULL_LOGGING_PROVIDER = 0,
        CONSOLE_LOGGING_PROVIDER = 1,
        SIMPLEFILE_LOGGING_PROVIDER = 2,
        LOG4CXX_LOGGING_PROVIDER = 3,
        MANAGED_LOGGING_PROVIDER = 4,
        UNKNOWN_LOGGING_PROVIDER = 256,
    }

    public enum SEVERITY
    {
        LOG_FATAL = 0,
        LOG_ERROR = -1,
        LOG_WARNING = -2,
        LOG_INFO = -3,
        LOG_DEBUG = -4,
        LOG_TRACE = -5,
    }
}
