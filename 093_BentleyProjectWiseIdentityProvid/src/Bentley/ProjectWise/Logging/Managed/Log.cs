using Bentley.ProjectWise.Logging.Managed.Utils;
using System;
using System.Collections.Concurrent;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// Managed code that exposes the native <see cref="Log"/> logging methods.
    /// </summary>
    internal abstract class Log : Utils.Log
    {
        /// <summary>
        /// Log a fatal logging message.
        /// </summary>
        /// <typeparam name="TCaller">Type of the caller object. This ensures that the context is correct.</typeparam>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerObject">Instance of object calling in to log. '<c>this</c>' should work for most cases.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Fatal<TCaller>(string loggerName, TCaller callerObject, string message, 
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_FATAL, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a fatal logging message.
        /// </summary>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerType">Type of the caller. This ensures that the context is correct.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Fatal(string loggerName, Type callerType, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_FATAL, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a error logging message.
        /// </summary>
        /// <typeparam name="TCaller">Type of the caller object. This ensures that the context is correct.</typeparam>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerObject">Instance of object calling in to log. '<c>this</c>' should work for most cases.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Error<TCaller>(string loggerName, TCaller callerObject, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_ERROR, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a error logging message.
        /// </summary>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerType">Type of the caller. This ensures that the context is correct.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Error(string loggerName, Type callerType, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_ERROR, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a warning logging message.
        /// </summary>
        /// <typeparam name="TCaller">Type of the caller object. This ensures that the context is correct.</typeparam>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerObject">Instance of object calling in to log. '<c>this</c>' should work for most cases.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Warning<TCaller>(string loggerName, TCaller callerObject, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_WARNING, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a warning logging message.
        /// </summary>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerType">Type of the caller. This ensures that the context is correct.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Warning(string loggerName, Type callerType, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_WARNING, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a info logging message.
        /// </summary>
        /// <typeparam name="TCaller">Type of the caller object. This ensures that the context is correct.</typeparam>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerObject">Instance of object calling in to log. '<c>this</c>' should work for most cases.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Info<TCaller>(string loggerName, TCaller callerObject, string message, 
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_INFO, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a info logging message.
        /// </summary>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerType">Type of the caller. This ensures that the context is correct.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Info(string loggerName, Type callerType, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_INFO, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a debug logging message.
        /// </summary>
        /// <typeparam name="TCaller">Type of the caller object. This ensures that the context is correct.</typeparam>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerObject">Instance of object calling in to log. '<c>this</c>' should work for most cases.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Debug<TCaller>(string loggerName, TCaller callerObject, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_DEBUG, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a debug logging message.
        /// </summary>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerType">Type of the caller. This ensures that the context is correct.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Debug(string loggerName, Type callerType, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_DEBUG, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a trace logging message.
        /// </summary>
        /// <typeparam name="TCaller">Type of the caller object. This ensures that the context is correct.</typeparam>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerObject">Instance of object calling in to log. '<c>this</c>' should work for most cases.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Trace<TCaller>(string loggerName, TCaller callerObject, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_TRACE, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Log a trace logging message.
        /// </summary>
        /// <param name="loggerName">Namespace to log against.</param>
        /// <param name="callerType">Type of the caller. This ensures that the context is correct.</param>
        /// <param name="message">Message to log.</param>
        /// <param name="callerMemberName">Name of the method making the call.</param>
        /// <param name="callerLineNumber">Number of the line on which the call was made.</param>
        public static void Trace(string loggerName, Type callerType, string message,
            [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
            [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Message(loggerName, SEVERITY.LOG_TRACE, MakeContextMessage(callerType,callerMemberName, callerLineNumber, message));
        }
    }
}
