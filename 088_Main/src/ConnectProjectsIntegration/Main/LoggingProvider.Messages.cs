/*
 * Forwards the UI layer's severity checks and log messages to the managed logging library,
 * converting each severity on the way and passing the namespace through unchanged.
 */
using static ConnectProjectsIntegration.Ui.Utils.Logging;

namespace ConnectProjectsIntegration.Main.LoggingUtils
{
    /// <summary>
    /// Hands the UI's log messages on to the DMS client's logging.
    /// </summary>
    internal partial class LoggingProvider
    {
        public bool IsSeverityEnabled(string nameSpace, MessageSeverity severity)
        {
            // ConvertToSEVERITY maps the UI severity, and the cast turns its result into the
            // logging library's SEVERITY enum.
            return Bentley.ProjectWise.Logging.Managed.Utils.Log.IsSeverityEnabled(nameSpace, (Bentley.ProjectWise.Logging.Managed.SEVERITY)ConvertToSEVERITY(severity));
        }

        public void Log(string nameSpace, MessageSeverity severity, string message)
        {
            Bentley.ProjectWise.Logging.Managed.Utils.Log.Message(nameSpace, (Bentley.ProjectWise.Logging.Managed.SEVERITY)ConvertToSEVERITY(severity), message);
        }
    }
}
