using System;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// The available back-end logging providers.
    /// </summary>
    public enum LoggingProviderType : int
    {
        NULL_LOGGING_PROVIDER = 0,
        CONSOLE_LOGGING_PROVIDER = 1,
        SIMPLEFILE_LOGGING_PROVIDER = 2,
        LOG4CXX_LOGGING_PROVIDER = 3,
        MANAGED_LOGGING_PROVIDER = 4,
        UNKNOWN_LOGGING_PROVIDER = 256,
    }

    /// <summary>
    /// Flags used when activating a back-end logging provider.
    /// </summary>
    public enum ProviderActivationFlags : int
    {
        PAF_SameDirectory = 1,
    }

    /// <summary>
    /// Message severity levels, from most to least severe.
    /// </summary>
    public enum SEVERITY : int
    {
        LOG_FATAL = 0,
        LOG_ERROR = -1,
        LOG_WARNING = -2,
        LOG_INFO = -3,
        LOG_DEBUG = -4,
        LOG_TRACE = -5,
    }
}
