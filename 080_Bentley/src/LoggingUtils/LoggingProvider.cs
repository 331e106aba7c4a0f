using Bentley.ProjectWise.Utils.LogUtils;

namespace LoggingUtils
{
    class LoggingProvider : ILoggingProvider
    {
        private static Bentley.ProjectWise.Logging.SEVERITY ConvertToSEVERITY(MessageSeverity severity)
        {
            return (Bentley.ProjectWise.Logging.SEVERITY)severity;
        }
    }
}
