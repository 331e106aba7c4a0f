using System;
using System.Runtime.CompilerServices;
using System.Threading;

namespace ConnectIntegration.Ui.Utils
    {
    public static class Logging
        {
    #region [Public] interface Public

        public interface ILoggingProvider
            {
            /// <summary>
            /// Checks whether messages of the given severity are logged for the given namespace.
            /// </summary>
            bool IsSeverityEnabled (string nameSpace, MessageSeverity severity);

            /// <summary>
            /// Log the provided message.
            /// </summary>
            void Log (string nameSpace, MessageSeverity severity, string message);
            }

        #endregion


    #region [Public] enum MessageSeverity

        public enum MessageSeverity
            {
            Fatal = 0,
            Error = -1,
            Warning = -2,
            Info = -3,
            Debug = -4,
            Trace = -5
            }

        #endregion


    #region [Public] Properties Public

        /// <summary>
        /// Logging provider for the UI project. Default value is null, which indicates that logging is disabled.
        /// </summary>
        public static ILoggingProvider LoggingProvider
            {
            get { return (s_loggingProvider); }
            set { Interlocked.CompareExchange (ref s_loggingProvider, value, null); }
            }

        #endregion


    #region [Public] Methods Public

        /// <summary>
        /// Checks to see if the specified trace is able to be logged.
        /// </summary>
        public static bool IsSeverityEnabled (string nameSpace, MessageSeverity severity)
            {
            ILoggingProvider logger = LoggingProvider;

            if (null == logger)
                return (false);

            return logger.IsSeverityEnabled (nameSpace, severity);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log.
        /// </summary>
        public static void LogMessage (string nameSpace, MessageSeverity severity, string message)
            {
            ILoggingProvider logger = LoggingProvider;

            if (null == logger)
                return;

            logger.Log (nameSpace, severity, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log.
        /// </summary>
        public static void LogMessage (string nameSpace, MessageSeverity severity, string messageFormat, params object[] messageArgs)
            {
            ILoggingProvider logger = LoggingProvider;

            if (null == logger)
                return;

            if (!logger.IsSeverityEnabled (nameSpace, severity))
                return;

            string message = string.Format (messageFormat, messageArgs);

            logger.Log (nameSpace, severity, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogFatal (string nameSpace, string message)
            {
            LogMessage (nameSpace, MessageSeverity.Fatal, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogFatal (string nameSpace, string messageFormat, params object[] messageArgs)
            {
            LogMessage (nameSpace, MessageSeverity.Fatal, messageFormat, messageArgs);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogError (string nameSpace, string message)
            {
            LogMessage (nameSpace, MessageSeverity.Error, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogError (string nameSpace, string messageFormat, params object[] messageArgs)
            {
            LogMessage (nameSpace, MessageSeverity.Error, messageFormat, messageArgs);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogWarning (string nameSpace, string message)
            {
            LogMessage (nameSpace, MessageSeverity.Warning, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogWarning (string nameSpace, string messageFormat, params object[] messageArgs)
            {
            LogMessage (nameSpace, MessageSeverity.Warning, messageFormat, messageArgs);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogInfo (string nameSpace, string message)
            {
            LogMessage (nameSpace, MessageSeverity.Info, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogInfo (string nameSpace, string messageFormat, params object[] messageArgs)
            {
            LogMessage (nameSpace, MessageSeverity.Info, messageFormat, messageArgs);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogDebug (string nameSpace, string message)
            {
            LogMessage (nameSpace, MessageSeverity.Debug, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogDebug (string nameSpace, string messageFormat, params object[] messageArgs)
            {
            LogMessage (nameSpace, MessageSeverity.Debug, messageFormat, messageArgs);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogTrace (string nameSpace, string message)
            {
            LogMessage (nameSpace, MessageSeverity.Trace, message);
            }


        /// <summary>
        /// Write the provided messageFormat string to the specified log at the specified severity level.
        /// </summary>
        public static void LogTrace (string nameSpace, string messageFormat, params object[] messageArgs)
            {
            LogMessage (nameSpace, MessageSeverity.Trace, messageFormat, messageArgs);
            }


        /// <summary>
        /// Helper method to be used in the logging macros to create the path to be used in the output file.
        /// We need this info because the current libLogger fully qualifies for us.
        /// </summary>
        public static string GetMyNameSpace (object callerObject, [CallerMemberName] string callerMemberName = null)
            {
            if (null == callerObject)
                return (GetMyNameSpaceCore (null, callerMemberName));

            return (GetMyNameSpaceCore (callerObject.GetType ().FullName, callerMemberName));
            }


        /// <summary>
        /// Helper method to be used in the logging macros to create the path to be used in the output file.
        /// We need this info because the current libLogger fully qualifies for us.
        /// </summary>
        public static string GetMyNameSpace (string callerTypeName, [CallerMemberName] string callerMemberName = null)
            {
            return (GetMyNameSpaceCore (callerTypeName, callerMemberName));
            }


        /// <summary>
        /// Common implementation used by our public static functions.
        /// </summary>
        static string GetMyNameSpaceCore (string callerTypeName, string callerMemberName)
            {
            if (string.IsNullOrEmpty (callerMemberName))
                callerMemberName = "UnknownFunction";

            if (string.IsNullOrEmpty (callerTypeName))
                return (MakeNameSpace ("UnknownType") + "." + callerMemberName);

            const string UiModuleNamespace = "ConnectIntegration.Ui";
            if (!callerTypeName.StartsWith (UiModuleNamespace, StringComparison.OrdinalIgnoreCase))
                return (MakeNameSpace (callerTypeName) + "." + callerMemberName);

            return ("pwise.aawindms." + callerTypeName + "." + callerMemberName);
            }


        /// <summary>
        /// Helper method to create fully qualified defaultProvider namespace for this module.
        /// </summary>
        public static string MakeNameSpace (string subNameSpace)
            {
            return (GetDefaultNameSpace () + "." + subNameSpace);
            }


        /// <summary>
        /// Helper method to get the default namespace for this module.
        /// </summary>
        public static string GetDefaultNameSpace ()
            {
            return (s_defaultNameSpace);
            }


        private static ILoggingProvider s_loggingProvider = null;
        private static string s_defaultNameSpace = "pwise.ConnectIntegration.Ui"; // note: naming convention used by libLogger

        #endregion
        }
    }
