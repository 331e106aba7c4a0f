using Bentley.ProjectWise.Logging;
using static Bentley.ProjectWise.Utils.LogUtils;

namespace LoggingUtils
{
    /// <summary>
    /// Hybrid <see cref="ILoggingProvider"/> implementation.
    /// <para>
    /// .NET Hybrid ILoggingProvider implementation, that logs to ProjectWise DMS location.
    /// </para>
    /// </summary>
    internal partial class LoggingProvider : ILoggingProvider
    {
        private static SEVERITY ConvertToSEVERITY(MessageSeverity severity)
        {
            return (SEVERITY)severity;
        }

        public LoggingProvider()
        {
        }
    }
}
