namespace Bentley.ProjectWise.Logging.Managed
{
using Bentley.ProjectWise.Logging.Managed.Utils;
using System;
using System.Runtime.CompilerServices;

    /// <summary>
    /// Class Log
    /// </summary>
    abstract class Log : Bentley.ProjectWise.Logging.Managed.Utils.Log
    {
        /// <summary>
        /// Write the specified message to the log as FATAL level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <typeparam name="TCaller"></typeparam>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerObject">The caller object.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Fatal<TCaller>(String loggerName, TCaller callerObject, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_FATAL, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }
        /// <summary>
        /// Write the specified message to the log as FATAL level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Fatal(String loggerName, Type callerType, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_FATAL, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Write the specified message to the log as ERROR level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <typeparam name="TCaller"></typeparam>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerObject">The caller object.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Error<TCaller>(String loggerName, TCaller callerObject, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_ERROR, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }
        /// <summary>
        /// Write the specified message to the log as ERROR level message, include the given type name and function name for context purpose
        /// </summary>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Error(String loggerName, Type callerType, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_ERROR, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Write the specified message to the log as WARNING level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <typeparam name="TCaller"></typeparam>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerObject">The caller object.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Warning<TCaller>(String loggerName, TCaller callerObject, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_WARNING, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }
        /// <summary>
        /// Write the specified message to the log as WARNING level message, include the given type name and function name for context purpose
        /// </summary>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Warning(String loggerName, Type callerType, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_WARNING, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Write the specified message to the log as INFO level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <typeparam name="TCaller"></typeparam>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerObject">The caller object. Only its type is used.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Info<TCaller>(String loggerName, TCaller callerObject, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_INFO, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }
        /// <summary>
        /// Write the specified message to the log as INFO level message, include the given type name and function name for context purpose
        /// </summary>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Info(String loggerName, Type callerType, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_INFO, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Write the specified message to the log as DEBUG level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <typeparam name="TCaller"></typeparam>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerObject">The caller object.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Debug<TCaller>(String loggerName, TCaller callerObject, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_DEBUG, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }
        /// <summary>
        /// Write the specified message to the log as DEBUG level message, include the given type name and function name for context purpose
        /// </summary>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Debug(String loggerName, Type callerType, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_DEBUG, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Write the specified message to the log as TRACE level message, include the TCaller name and function name for context purpose
        /// </summary>
        /// <typeparam name="TCaller"></typeparam>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerObject">The caller object.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Trace<TCaller>(String loggerName, TCaller callerObject, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_TRACE, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }
        /// <summary>
        /// Write the specified message to the log as TRACE level message, include the given type name and function name for context purpose
        /// </summary>
        /// <param name="loggerName">Name of the logger.</param>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="message">The message.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public static void Trace(String loggerName, Type callerType, String message, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_TRACE, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }
    }

    /// <summary>
    /// Class used to log an enter..exit flow in function.
    /// </summary>
    class ScopeLogger : ScopeLoggerBase
    {
        /// <summary>
        /// Log current thread with the caller type name, function name and caller file line number for context purpose
        /// </summary>
        /// <param name="callerType">The type of the caller.</param>
        /// <param name="callerMemberName">Name of the caller member.</param>
        /// <param name="callerLineNumber">The caller line number.</param>
        public ScopeLogger(Type callerType, [CallerMemberName]String callerMemberName = null, [CallerLineNumber]int callerLineNumber = 0) : base(callerType, callerMemberName, callerLineNumber)
        {
        }

        /// <summary>
        /// Log current thread with the function name and caller file line number for context purpose
        /// </summary>
        /// <param name="callerLineNumber">The caller line number.</param>
        /// <param name="functionName">Name of the caller member.</param>
        public ScopeLogger(string functionName, [CallerLineNumber]int callerLineNumber = 0) : base(functionName, callerLineNumber)
        {

        }
    }
}
