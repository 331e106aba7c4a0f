/*
 * Static logging front end that turns a logger name, a caller type and a message into one call to
 * Utils.Log.Message at a fixed severity. Each of the six severities has two overloads: a generic
 * one that takes the caller's type from its type argument, and one that takes a Type for code
 * without an instance. The compiler fills in the member name and line number from the call site
 * unless the caller passes them, and MakeContextMessage combines them with the type and the
 * message.
 */
using Bentley.ProjectWise.Logging.Managed;
using System;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// Abstract with only a protected constructor, so it is used through its static methods rather
    /// than instantiated.
    /// </summary>
    abstract class Log : Utils.Log
    {
        // Logging support for: Debug, Error, Fatal, Info, Trace and Warning

        #region Debug/Error/Fatal/Info/Trace/Warning<TCaller>(string loggerName, TCaller callerObject, string message, string callerMemberName = null, int callerLineNumber = 0)

        public static void Fatal<TCaller>(string loggerName, TCaller callerObject, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            // The logged type is typeof(TCaller), the static type at the call site, not the
            // runtime type of callerObject. Log.Error<ViewModelBase>(..., this, ...) logs
            // ViewModelBase even when called from a derived view model.
            Utils.Log.Message(loggerName, SEVERITY.LOG_FATAL, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// For static code with no instance, such as ProjectProperties, which passes
        /// typeof(ProjectProperties).
        /// </summary>
        public static void Fatal(string loggerName, Type callerType, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_FATAL, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Callers shown here log at this level just before throwing ArgumentNullException for a
        /// null parameter.
        /// </summary>
        public static void Error<TCaller>(string loggerName, TCaller callerObject, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_ERROR, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// ProjectProperties passes a member name and a line explicitly, and explicit arguments
        /// replace the values the compiler would supply.
        /// </summary>
        public static void Error(string loggerName, Type callerType, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_ERROR, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }


        /// <summary>
        /// Same shape as Error, and only the severity passed through differs.
        /// </summary>
        public static void Warning<TCaller>(string loggerName, TCaller callerObject, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_WARNING, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        public static void Warning(string loggerName, Type callerType, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_WARNING, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Like the other overloads, it adds no formatting of its own beyond what
        /// MakeContextMessage builds.
        /// </summary>
        public static void Info<TCaller>(string loggerName, TCaller callerObject, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_INFO, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        public static void Info(string loggerName, Type callerType, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_INFO, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// ViewModelBase uses this level for its trace of each raised error event.
        /// </summary>
        public static void Debug<TCaller>(string loggerName, TCaller callerObject, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_DEBUG, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        public static void Debug(string loggerName, Type callerType, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_DEBUG, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// Trace and Debug differ only in the SEVERITY value they pass on.
        /// </summary>
        public static void Trace<TCaller>(string loggerName, TCaller callerObject, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_TRACE, MakeContextMessage(typeof(TCaller), callerMemberName, callerLineNumber, message));
        }

        /// <summary>
        /// The Type overload suits static callers, just as it does for the other severities.
        /// </summary>
        public static void Trace(string loggerName, Type callerType, String message, [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null, [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
        {
            Utils.Log.Message(loggerName, SEVERITY.LOG_TRACE, MakeContextMessage(callerType, callerMemberName, callerLineNumber, message));
        }

        #endregion

        protected Log()
        {
        }
    }
}
