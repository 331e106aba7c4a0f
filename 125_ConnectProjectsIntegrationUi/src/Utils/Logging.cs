using System.Runtime.CompilerServices;
using System.Threading;

namespace ConnectProjectsIntegration.Ui.Utils
{
    public static class Logging
    {
        #region Types and Constants
        //! Known Message Severity levels
        public enum MessageSeverity
        {
            Fatal = 0,
            Error = -1,
            Warning = -2,
            Info = -3,
            Debug = -4,
            Trace = -5,
        }

        //! Provide functionality to an application for logging operations that occur within that application.
        public interface ILoggingProvider
        {
            //! Asks the logger if it's willing to handle the specified message.
            /*!
                \param nameSpace message.
                \param message severity
                \return true if the message will be logged, and false otherwise.
            */
            bool IsSeverityEnabled(string nameSpace, MessageSeverity severity);
            //! Logs the specified simple string message.
            /*!
                \param nameSpace message.
                \param message severity
                \param message String of data to log.
            */
            void Log(string nameSpace, MessageSeverity severity, string message);
        }
        #endregion // Types and Constants

        #region Public Functions
        //! Asks the current logging provider whether messages of the specified severity are logged.
        /*!
            \param nameSpace message.
            \param message severity
            \return false if no logging provider is set.
        */
        public static bool IsSeverityEnabled(string nameSpace, MessageSeverity severity)
        {
            var loggingProvider = LoggingProvider;
            if (loggingProvider == null) return false;
            return loggingProvider.IsSeverityEnabled(nameSpace, severity);
        }
        //! Write a message to the standard logging/tracing mechanism, using the specified Severity as a detail level.
        /*!
            \param nameSpace message.
            \param message severity
            \param message (can be a formattable string)
        */
        public static void LogMessage(string nameSpace, MessageSeverity severity, string message)
        {
            var loggingProvider = LoggingProvider;
            if (loggingProvider == null) return;
            loggingProvider.Log(nameSpace, severity, message);
        }
        //! Write a message to the standard logging/tracing mechanism, using the specified Severity as a detail level.
        /*!
            \param nameSpace message.
            \param message severity
            \param messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogMessage(string nameSpace, MessageSeverity severity, string messageFormat, params object[] messageArgs)
        {
            var loggingProvider = LoggingProvider;
            if (loggingProvider == null) return;            
            if (!loggingProvider.IsSeverityEnabled(nameSpace, severity)) return;
            loggingProvider.Log(nameSpace, severity, string.Format(messageFormat, messageArgs));
        }
        //! Write a fatal message as a convenience function.
        /*!
            \param message source of the message.
            \param message message to log
        */
        public static void LogFatal(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Fatal, message);
        }
        //! Write a fatal message as a convenience function.
        /*!
            \param message source of the message.
            \param message messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogFatal(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Fatal, messageFormat, messageArgs);
        }
        //! Write an error message as a convenience function.
        /*! This corresponds to a failure to perform the task at hand
            \param message source of the message.
            \param message message to log
        */
        public static void LogError(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Error, message);
        }
        //! Write an error message as a convenience function.
        /*! This corresponds to a failure to perform the task at hand
            \param message source of the message.
            \param message messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogError(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Error, messageFormat, messageArgs);
        }
        //! Write a warning message as a convenience function.
        /*! This corresponds to conditions that ARE causing problems to at least one subsystem
            \param message source of the message.
            \param message message to log
        */
        public static void LogWarning(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Warning, message);
        }
        //! Write a warning message as a convenience function.
        /*! This corresponds to conditions that ARE causing problems to at least one subsystem
            \param message source of the message.
            \param message messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogWarning(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Warning, messageFormat, messageArgs);
        }
        //! Write an informational message as a convenience function.
        /*! This corresponds to conditions that are NOT causing problems, but are informational.
            \param message source of the message.
            \param message message to log
        */
        public static void LogInfo(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Info, message);
        }
        //! Write an informational message as a convenience function.
        /*! This corresponds to conditions that are NOT causing problems, but are informational.
            \param message source of the message.
            \param messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogInfo(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Info, messageFormat, messageArgs);
        }
        //! Write a debug message as a convenience function.
        /*! This corresponds to conditions that are helpful in diagnosing international errors, to developer and tech support
            \param message source of the message.
            \param message message to log
        */
        public static void LogDebug(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Debug, message);
        }
        //! Write a debug message as a convenience function.
        /*! This corresponds to conditions that are helpful in diagnosing international errors, to developer and tech support
            \param message source of the message.
            \param messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogDebug(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Debug, messageFormat, messageArgs);
        }
        //! Write a trace message as a convenience function.
        /*! This corresponds to conditions that are super helpful in diagnosing international errors, to developer and tech support
            \param message source of the message.
            \param message message to log
        */
        public static void LogTrace(string nameSpace, string message)
        {
            LogMessage(nameSpace, MessageSeverity.Trace, message);
        }
        //! Write a trace message as a convenience function.
        /*! This corresponds to conditions that are super helpful in diagnosing international errors, to developer and tech support
            \param message source of the message.
            \param messageFormat (can be a formattable string)
            \param messageArgs formatting arguments
        */
        public static void LogTrace(string nameSpace, string messageFormat, params object[] messageArgs)
        {
            LogMessage(nameSpace, MessageSeverity.Trace, messageFormat, messageArgs);
        }
        //! Build the namespace for a new message in the standard format for the current implementation.
        /*!
            \param callerOwnerType The type defining the calling function
            \param callerMemberName The (optional) member name of the calling function.
            \return A namespace for logging on behalf of the caller
        */
        public static string GetMyNameSpace(object callerObject, [CallerMemberName]string callerMemberName = null)
        {
            return GetMyNameSpaceCore((callerObject == null) ? null : callerObject.GetType().FullName, callerMemberName);
        }
        //! Build the namespace for a new message in the standard format for the current implementation.
        /*!
            \param callerOwnerType The type defining the calling function
            \param callerMemberName The (optional) member name of the calling function.
            \return A namespace for logging on behalf of the caller
        */
        public static string GetMyNameSpace(System.Type callerOwnerType, [CallerMemberName]string callerMemberName = null)
        {
            return GetMyNameSpaceCore((null == callerOwnerType) ? null : callerOwnerType.FullName, callerMemberName);
        }
        //! Build the namespace for a new message in the standard format for the current implementation.
        /*!
            \param callerOwnerTypeName The name of the type defining the calling function
            \param callerMemberName The (optional) member name of the calling function.
            \return A namespace for logging on behalf of the caller
        */
        public static string GetMyNameSpace(string callerOwnerTypeName, [CallerMemberName]string callerMemberName = null)
        {
            return GetMyNameSpaceCore(callerOwnerTypeName, callerMemberName);
        }        
        //! Build a namespace below the default namespace.
        /*!
            \param subNameSpace subnamespace for the class name.
            \return A namespace for logging related to the supplied subnamespace.
        */
        public static string MakeNameSpace(string subNameSpace)
        {
            return GetDefaultNameSpace() + "." + subNameSpace;
        }
        // set and get methods

        //! Get the 'default' namespace to use, if a namespace can't be determined for an operation.
        public static string GetDefaultNameSpace()
        {
            return s_defaultNameSpace;
        }

        public static ILoggingProvider LoggingProvider
        {
            get { return s_loggingProvider; }
            set { Interlocked.CompareExchange(ref s_loggingProvider, value, null); }
        }
        #endregion // Public Functions


        #region Internal and Private Functions
        //! Build the namespace for a new message in the standard format for the current implementation.
        /*!
            \param callerOwnerType The type defining the calling function
            \param callerMemberName The (optional) member name of the calling function  
            \return A namespace for logging on behalf of the caller
        */
        private static string GetMyNameSpaceCore(string callerOwnerTypeName, string callerMemberName)
        {
            if (string.IsNullOrEmpty(callerMemberName))
                callerMemberName = "UnknownFunction";

            if (string.IsNullOrEmpty(callerOwnerTypeName))
                return MakeNameSpace("UnknownType") + "." + callerMemberName;

            if (!callerOwnerTypeName.StartsWith("ConnectProjectsIntegration.Ui", System.StringComparison.OrdinalIgnoreCase))
                return MakeNameSpace(callerOwnerTypeName) + "." + callerMemberName;

            return "pwise.aawindms." + callerOwnerTypeName + "." + callerMemberName;
        }
        #endregion // Internal and Private Functions

        #region Locals
        private static ILoggingProvider s_loggingProvider = null;

        //! This is the 'default' namepsace to use, when a namespace can't be otherwise determined for an operation.
        private static string s_defaultNameSpace = @"pwise.aawindms.ConnectProjectsIntegration.Ui";
        #endregion
    }
}
