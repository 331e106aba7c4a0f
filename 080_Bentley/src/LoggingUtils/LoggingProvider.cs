/*
 * Converts a MessageSeverity into the ProjectWise logging SEVERITY enum for this logging provider.
 */
using static Bentley.ProjectWise.Utils.LogUtils;

namespace LoggingUtils
{
    partial class LoggingProvider : ILoggingProvider
    {
        private static Bentley.ProjectWise.Logging.SEVERITY ConvertToSEVERITY(MessageSeverity severity)
        {
            // The cast keeps the underlying number, not the member name, so both enums must use
            // matching values.
            return (Bentley.ProjectWise.Logging.SEVERITY)severity;
        }
    }
}
