namespace Bentley.ProjectWise.Logging.Managed.Utils
{
    public abstract partial class Log
    {
        /// <summary>
        /// The logger with the specified name (the logging library caches it).
        /// </summary>
        static public ILogger GetLogger(string loggerName)
        {
            return Logger.GetLogger(loggerName);
        }

        /// <summary>
        /// Returns true if the logger w/ the specified loggerName logs messages of that severity.
        /// </summary>
        static public bool IsSeverityEnabled(string loggerName, SEVERITY severity)
        {
            return GetLogger(loggerName).IsSeverityEnabled(severity);
        }

        /// <summary>
        /// Log a message in a logger w/ the specified loggerName if that severity is enabled.
        /// </summary>
        static public void Message(string loggerName, SEVERITY severity, string message)
        {
            ILogger logger = GetLogger(loggerName);
            if (logger.IsSeverityEnabled(severity))
            {
                logger.Message(severity, message);
            }
        }
    }
}
