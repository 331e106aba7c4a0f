// Stand-in for the logging helpers of the maker's Bentley.ECSystem library (not served): loggers of Bentley.Logging.
using System;
using Bentley.Logging;

namespace Bentley.ECSystem.Logging
{
    public static class LoggerManager
    {
        public static ILogger CreateLogger(string name) => LoggerFactory.createLogger(name);

        /// <summary>Logs an exception as an error.</summary>
        public static void LogErrorAndAssert(ILogger logger, Exception exception)
        {
            logger.error(exception.ToString());
        }
    }
}
