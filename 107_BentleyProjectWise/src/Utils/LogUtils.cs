using System;
using System.Runtime.CompilerServices;
using System.Threading;

namespace Bentley.ProjectWise.Utils
{
    /// <summary>
    /// Provides methods for logging.
    /// </summary>
    public static class LogUtils
    {
        /// <summary>
        /// Gets or sets the LoggingProvider that is being used to log the messages.
        /// The value of this property can only be set once.
        /// </summary>
        public static ILoggingProvider LoggingProvider
        {
            get
            {
                return s_loggingProvider;
            }
            set
            {
                Interlocked.CompareExchange(ref s_loggingProvider, value, null);
            }
        }

        /// <summary>
        /// Returns whether or not the specified severity is enabled for logging.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="severity">The severity of the message.</param>
        /// <returns>Returns true if the specified severity is enabled; otherwise returns false.</returns>
        public static bool IsSeverityEnabled(string nameSpace, MessageSeverity severity)
        {
            ILoggingProvider prov = LoggingProvider;
            
            if (null == prov)
                return false;

            return prov.IsSeverityEnabled(nameSpace, severity);
        }

        /// <summary>
        /// Logs a message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="severity">The severity of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogMessage(string nameSpace, MessageSeverity severity, string message)
        {
            ILoggingProvider prov = LoggingProvider;

            if (null == prov)
                return;

            prov.Log(nameSpace, severity, message);
        }

        /// <summary>
        /// Formats and logs a message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="severity">The severity of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogMessage(string nameSpace, MessageSeverity severity, string messageFormat, params object[] messageArgs)
        {
            ILoggingProvider prov = LoggingProvider;

            if (null == prov)
                return;

            if (!prov.IsSeverityEnabled(nameSpace, severity))
                return;

            prov.Log(nameSpace, severity, string.Format(messageFormat, messageArgs));
        }

        /// <summary>
        /// Logs a Fatal message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogFatal(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Fatal, message);
        }

        /// <summary>
        /// Formats and Logs a Fatal message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogFatal(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Fatal, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs an Error message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogError(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Error, message);
        }

        /// <summary>
        /// Formats and Logs an Error message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogError(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Error, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs a Warning message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogWarning(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Warning, message);
        }

        /// <summary>
        /// Formats and Logs a Warning message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogWarning(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Warning, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs an Info message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogInfo(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Info, message);
        }

        /// <summary>
        /// Formats and Logs an Info message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogInfo(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Info, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs an Debug message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogDebug(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Debug, message);
        }

        /// <summary>
        /// Formats and Logs a Debug message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogDebug(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Debug, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs an Trace message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="message">The message to log</param>
        public static void LogTrace(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Trace, message);
        }

        /// <summary>
        /// Formats and Logs a Trace message.
        /// </summary>
        /// <param name="nameSpace">The namespace of the message.</param>
        /// <param name="messageFormat">The format of the message to log</param>
        /// <param name="messageArgs">The message arguments.</param>
        public static void LogTrace(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Trace, messageFormat, messageArgs);
        }

        /// <summary>
        /// Get namespace based on caller object and member name to log message.
        /// </summary>
        /// <param name="callerObject">object which call GetMyNameSpace function.</param>
        /// <param name="callerMemberName">caller member name, such as method/ property/ field, by default this can be automatically </param>
        /// <returns>Returns the namespace.</returns>
        public static string GetMyNameSpace(object callerObject, [CallerMemberName] string callerMemberName = null)
        {
            return (null == callerObject)? GetMyNameSpaceCore(null, callerMemberName) :
                GetMyNameSpaceCore(callerObject.GetType().FullName, callerMemberName);
        }

        /// <summary>
        /// Get namespace based on caller object type and caller member name for logging message.
        /// </summary>
        /// <param name="callerOwnerType">object type of caller, which call GetMyNameSpace function.</param>
        /// <param name="callerMemberName">caller member name, such as method/ property/ field, by default this can be automatically </param>
        /// <returns>Returns the namespace.</returns>
        public static string GetMyNameSpace(Type callerOwnerType, [CallerMemberName] string callerMemberName = null)
        {
            return (null == callerOwnerType)? GetMyNameSpaceCore(null, callerMemberName) :
                GetMyNameSpaceCore(callerOwnerType.FullName, callerMemberName);
        }

        /// <summary>
        /// Get namespace based on caller object type name and caller member name for logging message.
        /// </summary>
        /// <param name="callerOwnerTypeName">object type name of caller, which call GetMyNameSpace function.</param>
        /// <param name="callerMemberName">caller member name, such as method/ property/ field, by default this can be automatically </param>
        /// <returns>Returns the namespace.</returns>
        public static string GetMyNameSpace(string callerOwnerTypeName, [CallerMemberName] string callerMemberName = null)
        {
            return GetMyNameSpaceCore(callerOwnerTypeName, callerMemberName);
        }

        private static string GetMyNameSpaceCore(string callerOwnerTypeName, string callerMemberName)
        {
            if (string.IsNullOrEmpty(callerMemberName))
            {
                callerMemberName = "UnknownFunction";
            }

            if (string.IsNullOrEmpty(callerOwnerTypeName))
            {
                return MakeNameSpace("UnknownType") + "." + callerMemberName;
            }

            if (!callerOwnerTypeName.StartsWith(GetDefaultNameSpace(), StringComparison.OrdinalIgnoreCase))
            {
                return MakeNameSpace(callerOwnerTypeName) + "." + callerMemberName;
            }
            else
            {
                return callerOwnerTypeName + "." + callerMemberName;
            }
        }

        /// <summary>
        /// Make namespace for Connect Integration use based on sub name space.
        /// </summary>
        /// <param name="subNameSpace">sub namespace</param>
        /// <returns>Returns the namespace.</returns>
        public static string MakeNameSpace(string subNameSpace)
        {
            return GetDefaultNameSpace() + "." + subNameSpace;
        }

        /// <summary>
        /// Get default namespace for Connect Integration use.
        /// </summary>
        /// <returns>Returns the default namespace.</returns>
        public static string GetDefaultNameSpace()
        {
            return s_defaultNameSpace;
        }

        /// <summary>
        /// There can be multiple message providers.
        /// This interface abstracts the output to communicate with different
        /// 3rd party utility libraries that provides similar
        /// capabilities such as text window, etc. There is typically
        /// only 1 instance of this class.
        /// </summary>
        public interface ILoggingProvider
        {
            /// <summary>
            /// Determines if the specified severity is enabled.
            /// </summary>
            /// <param name="nameSpace">The namespace of the message.</param>
            /// <param name="severity">The severity of the message.</param>
            /// <returns>Returns true if the specified severity is enabled; otherwise returns false.</returns>
            bool IsSeverityEnabled(string nameSpace, MessageSeverity severity);

            /// <summary>
            /// Performs logging operations.
            /// </summary>
            /// <param name="nameSpace">The namespace of the message.</param>
            /// <param name="severity">The severity of the message.</param>
            /// <param name="message">The message</param>
            void Log(string nameSpace, MessageSeverity severity, string message);
        }

        /// <summary>
        /// The severity of the message.
        /// </summary>
        public enum MessageSeverity
        {
            /// <summary>
            /// Serious error was detected.
            /// The operation may not be able to continue properly and may need to be aborted.
            /// </summary>
            Fatal = 0,

            /// <summary>
            /// The operation may not have finished as expected.
            /// </summary>
            Error = -1,

            /// <summary>
            /// The operation may be affected by an unexpected circumstance.
            /// The overall function should not be affected.
            /// </summary>
            Warning = -2,

            /// <summary>
            /// Generic information. Default level.<br />
            /// At startup normal files loaded.<br />
            /// At startup optional files that are not present.<br />
            /// </summary>
            Info = -3,

            /// <summary>
            /// Debugging information.<br />
            /// At startup environment variable resolution results.<br />
            /// Exposes internal state of the code.<br />
            /// </summary>
            Debug = -4,

            /// <summary>
            /// The most verbose level. This level tells everything, could be used for displaying the state of any of the code running.
            /// </summary>
            Trace = -5
        }

        private static ILoggingProvider s_loggingProvider = null;
        private static string s_defaultNameSpace = "Bentley.ProjectWise.ConnectIntegration";
    }
}
