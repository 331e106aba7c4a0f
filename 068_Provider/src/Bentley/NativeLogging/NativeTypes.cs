// The native logging types that Module1's provider callbacks name: the native severities (the values of the DMS
// client's logger) and the native objects that the callbacks get only as pointers.
namespace Bentley.NativeLogging
{
    public enum SEVERITY : int
    {
        LOG_FATAL = 0,
        LOG_ERROR = -1,
        LOG_WARNING = -2,
        LOG_INFO = -3,
        LOG_DEBUG = -4,
        LOG_TRACE = -5
    }
}

namespace Bentley.NativeLogging.Provider
{
    /// <summary>The native provider object whose callbacks Module1 holds.</summary>
    public struct ManagedInteropProvider
    {
    }

    /// <summary>A logger's context as the native provider hands it on.</summary>
    public struct ILogProviderContext
    {
    }

    /// <summary>The context Module1 makes for a logger: the handle of the managed logger (see LoggerHandle).</summary>
    public struct ManagedInteropProviderContext
    {
        public LoggerHandle Handle;
    }
}

/// <summary>The GC handle of a managed logger, kept in native memory.</summary>
public struct LoggerHandle
{
    public int Handle;
}
