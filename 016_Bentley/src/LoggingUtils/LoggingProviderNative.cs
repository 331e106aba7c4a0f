/*
 * Answers the provider's severity checks and log calls through the managed Log utility, converting
 * each MessageSeverity with ConvertToSEVERITY and casting the result to the managed SEVERITY type.
 */
using Bentley.ProjectWise.Logging;
using static Bentley.ProjectWise.Utils.LogUtils;
using Managed = Bentley.ProjectWise.Logging.Managed;

namespace LoggingUtils
{
    internal partial class LoggingProvider
    {
        public bool IsSeverityEnabled(string nameSpace, MessageSeverity severity)
        {
            return Managed.Utils.Log.IsSeverityEnabled(nameSpace, (Managed.SEVERITY)ConvertToSEVERITY(severity));
        }

        public void Log(string nameSpace, MessageSeverity severity, string message)
        {
            Managed.Utils.Log.Message(nameSpace, (Managed.SEVERITY)ConvertToSEVERITY(severity), message);
        }
    }
}
