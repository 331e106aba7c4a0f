using System;
using System.Linq;
using System.Threading;
using System.Runtime.CompilerServices;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;


namespace Bentley.ProjectWise.Utils
{
    /// <summary>
    /// Helper utilities for logging.
    /// <para>
    /// To log, you must plug-in a logging model conforming to the ILoggingProvider  interface before using the logger. 
    /// You can plug-in a model by using the LogUtils.LoggingProvider property.
    /// </para>
    /// </summary>
    public static class LogUtils
    {
        /// <summary>
        /// Determines whether a particular severity is active for the requested namespace.
        /// this function helps avoid constructing the message to be logged (string concatenation, introspection methods, etc.,) where not needed
        /// </summary>
        public static bool IsSeverityEnabled(string nameSpace, MessageSeverity severity)
        {
            ILoggingProvider provider = LoggingProvider;
            if (null == provider)
            {
                return false;
            }
            return provider.IsSeverityEnabled(nameSpace, severity);
        }

        /// <summary>
        /// Logs a message of a given severity
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="severity">message severity</param>
        /// <param name="message">message to be logged</param>
        public static void LogMessage(string nameSpace, MessageSeverity severity, String message)
        {
            ILoggingProvider provider = LoggingProvider;
            if (null == provider)
            {
                return;
            }
            provider.Log(nameSpace, severity, message);
        }

        /// <summary>
        /// Logs a message with a given severity
        /// </summary>
        /// <param name="nameSpace">name space</param>
        /// <param name="severity">message severity</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogMessage(string nameSpace, MessageSeverity severity, string messageFormat, params object[] messageArgs)
        {
            ILoggingProvider provider = LoggingProvider;
            if (null == provider)
            {
                return;
            }

            if (!provider.IsSeverityEnabled(nameSpace, severity))
            {
                return;
            }
            provider.Log(nameSpace, severity, String.Format(messageFormat, messageArgs));
        }

        /// <summary>
        /// Logs a Fatal message; which caused the system to crash
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="message">fatal message text</param>
        public static void LogFatal(string nameSpace, String message)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Fatal, message);
        }
        /// <summary>
        /// Logs a Fatal message
        /// e.g. LogUtils.LogFatal(LDAPLog.UserManager.Connect, "can't connect to ldap server, url={0}, error={1}", url, error);
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogFatal(string nameSpace, string messageFormat, params Object[] messageArgs)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Fatal, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs an Error message
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="message">text of message to be logged</param>
        public static void LogError(string nameSpace, String message)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Error, message);
        }
        /// <summary>
        /// Logs an Error message
        /// e.g. LogUtils.LogError(LDAPLog.UserManager.Connect, "ldap server sent a bad response, url={0}, response={1}", url, response);
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogError(string nameSpace, string messageFormat, params Object[] messageArgs)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Error, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs a Warning message
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="message">text of message to be logged</param>
        public static void LogWarning(string nameSpace, String message)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Warning, message);
        }
        /// <summary>
        /// Log a Warning message
        /// e.g. LogUtils.LogWarning(LDAPLog.UserManager.Connect, "ldap sever did not respond within 4 seconds, url={0}", url);
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogWarning(string nameSpace, string messageFormat, params Object[] messageArgs)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Warning, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs an informational message
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="message">text of message to be logged</param>
        public static void LogInfo(string nameSpace, String message)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Info, message);
        }
        /// <summary>
        /// Logs an informational message
        /// e.g. LogUtils.LogInfo(LDAPLog.UserManager.Connect, "connected to ldap server, url={0}", url);
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogInfo(string nameSpace, string messageFormat, params Object[] messageArgs)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Info, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs a debug message
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="message">text of message to be logged</param>
        public static void LogDebug(string nameSpace, String message)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Debug, message);
        }
        /// <summary>
        /// Logs a debug message
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogDebug(string nameSpace, string messageFormat, params Object[] messageArgs)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Debug, messageFormat, messageArgs);
        }

        /// <summary>
        /// Logs a trace message
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="message">text of message to be logged</param>
        public static void LogTrace(string nameSpace, String message)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Trace, message);
        }
        /// <summary>
        /// Logs a trace message
        /// e.g. LogUtils.LogTrace(LDAPLog.UserManager.Connect,"attempting to connect to ldap server, url={0}", url);
        /// </summary>
        /// <param name="nameSpace">logging namespace</param>
        /// <param name="messageFormat">message format as per string.Format</param>
        /// <param name="messageArgs">message paramters as per string.Format</param>
        public static void LogTrace(string nameSpace, string messageFormat, params Object[] messageArgs)
        {
            LogUtils.LogMessage(nameSpace, MessageSeverity.Trace, messageFormat, messageArgs);
        }

        /// <summary>
        /// Builds a logging namespace from the caller's type name and member name,
        /// e.g. called from MyNamespace.MyClass.MyMethod you'll get "pwise.security.sts.MyNamespace.MyClass.MyMethod".
        /// if you wana specify your own namespace use LogUtils.MakeNameSpace(subNameSpace)
        /// </summary>
        /// <param name="callerobject">the caller's this</param>
        /// <returns>a logging namespace for the caller</returns>
        public static String GetMyNameSpace(Object callerobject, [CallerMemberName] string callerMemberName = null)
        {
            if (null == callerobject)
            {
                return GetMyNameSpaceCore (null, callerMemberName);
            }
            return GetMyNameSpaceCore(callerobject.GetType().FullName, callerMemberName);
        }

        public static string GetMyNameSpace(System.Type callerOwnerType, [CallerMemberName] string callerMemberName = null)
        {
            if (null == callerOwnerType)
            {
                return GetMyNameSpaceCore(null, callerMemberName);
            }
            return GetMyNameSpaceCore(callerOwnerType.FullName, callerMemberName);
        }

        public static string GetMyNameSpace(string callerOwnerTypeName, [CallerMemberName] string callerMemberName = null)
        {
            return GetMyNameSpaceCore(callerOwnerTypeName, callerMemberName);
        }


        private static string GetMyNameSpaceCore(string callerOwnerTypeName, String callerMemberName)
        {
            if (String.IsNullOrEmpty(callerMemberName))
            {
                callerMemberName = "UnknownFunction";
            }

            if (String.IsNullOrEmpty(callerOwnerTypeName))
            {
                return MakeNameSpace("UnknownType") + "." + callerMemberName;
            }

            const string defaultPrefix = LoggingConstants.DefaultNamespace;
            if (!callerOwnerTypeName.StartsWith(defaultPrefix, StringComparison.OrdinalIgnoreCase))
            {
                return MakeNameSpace(callerOwnerTypeName) + "." + callerMemberName;
            }

            return ("pwise.security." + callerOwnerTypeName + "." + callerMemberName);
        }

        /// <summary>
        /// Makes a namespace from "pwise.security.sts." + subNameSpace
        /// e.g. MakeNameSpace("MyClass") returns "pwise.security.sts.MyClass"
        /// you cn also more make a detailed name space name by passing "MyType.MyMethod" 
        /// </summary>
        /// <param name="subNameSpace">the components of your sub namespace; separated with a dot</param>
        /// <returns>a full which you can use as a logging namespaces</returns>
        public static String MakeNameSpace(string subNameSpace)
        {
            return GetDefaultNameSpace() + "." + subNameSpace;
        }


        public static string GetDefaultNameSpace()
        {
            return s_defaultNameSpace;
        }
        private static string s_defaultNameSpace = LoggingConstants.DefaultNamespace;

        /// <summary>
        /// sets or gets the current logging provider.
        /// using this property you may plug-in custom loggers,
        /// trace listeners, third party log4.net, log4j, tracing providers etc.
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
        private static ILoggingProvider s_loggingProvider;

        /// <summary>
        /// Defines an interface for plugging in custom loggers or tracing providers, providing control over logging.
        /// </summary>
        public interface ILoggingProvider
        {
            /// <summary>
            /// Tests wither a given logging namespace has a given severity enabled
            /// </summary>
            bool IsSeverityEnabled(string nameSpace, MessageSeverity severity);

            /// <summary>
            /// Logs the requested message
            /// </summary>
            void Log(string nameSpace, MessageSeverity severity, String message);
        }

        /// <summary>
        /// Enum of log message types
        /// </summary>
        public enum MessageSeverity
        {
            /// <summary>
            /// Messages which force the system to crash.
            /// </summary>
            Fatal = 0,
            
            /// <summary>
            /// Messages which are serious but do not cause crashes
            /// </summary>
            Error = -1,

            /// <summary>
            /// Messages which warn that something may have caused an problem
            /// </summary>
            Warning = -2,

            /// <summary>
            /// Informational messages meant to just show logging activity
            /// </summary>
            Info = -3,

            /// <summary>
            /// Debug messages which may be printed out if a particular namespace is active
            /// </summary>
            Debug = -4,   

            /// <summary>
            /// Similar to debug messages - but designed to show frequent calls
            /// </summary>
            Trace = -5,
           
        }
    }
}
