using System;
using Bentley.Deliverables.Common.Properties;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.Common.Logging
{
    /// <summary>
    /// Wrapper class used to trace application events, errors, debugging information etc to log database.
    /// Uses Bentley.logging nuget package.
    /// </summary>
    public static class Logger
    {
        private static readonly Microsoft.Extensions.Logging.ILogger s_defaultLogger = new BentleyLogger();

        /// <summary>
        /// Determine whether the conditions are met to log the information for the specified log level
        /// </summary>
        public static bool IsEnabled(Microsoft.Extensions.Logging.LogLevel logLevel)
        {
            return s_defaultLogger.IsEnabled(logLevel);
        }

        /// <summary>
        /// Logs a message using the default logger.
        /// </summary>
        public static void Log(Microsoft.Extensions.Logging.LogLevel logLevel, string message)
        {
            s_defaultLogger.Log(logLevel, message);
        }

        /// <summary>
        /// Logs a msg with category NONE and an exception type
        /// </summary>
        /// <param name="exception">exception detail to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void LogException(Exception exception)
        {
            if (exception != null)
            {
                Log(Microsoft.Extensions.Logging.LogLevel.Error, exception.ToString());
            }
        }

        /// <summary>
        /// Logs a msg with category NONE and a type of QTR_Always
        /// </summary>
        /// <param name="line">text line to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void Trace(string line)
        {
            Log(Microsoft.Extensions.Logging.LogLevel.Trace, line);
        }

        /// <summary>
        /// Logs a msg with category NONE and a type of QDebug
        /// </summary>
        /// <param name="line">text line to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void Debug(string line)
        {
            Log(Microsoft.Extensions.Logging.LogLevel.Debug, line);
        }

        /// <summary>
        /// Logs a msg with category NONE and a type of QWarning
        /// </summary>
        /// <param name="line">text line to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void Warning(string line)
        {
            Log(Microsoft.Extensions.Logging.LogLevel.Warning, line);
        }

        /// <summary>
        /// Logs a msg with category NONE and a type of QInfo
        /// </summary>
        /// <param name="line">text line to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void Information(string line)
        {
            Log(Microsoft.Extensions.Logging.LogLevel.Information, line);
        }

        /// <summary>
        /// Logs a msg with category NONE and a type of QError
        /// </summary>
        /// <param name="line">text line to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void Error(string line)
        {
            Log(Microsoft.Extensions.Logging.LogLevel.Error, line);
        }

        /// <summary>
        /// Logs a msg with category NONE and a type of Fatal
        /// </summary>
        /// <param name="line">text line to log</param>
        [Obsolete("Use instance of logger, create with LoggerProvider")]
        public static void Critical(string line)
        {
            Log(Microsoft.Extensions.Logging.LogLevel.Critical, line);
        }
    }
}
