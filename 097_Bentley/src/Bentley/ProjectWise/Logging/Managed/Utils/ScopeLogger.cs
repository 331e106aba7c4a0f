using System;

namespace Bentley.ProjectWise.Logging.Managed.Utils
{
    /// <summary>
    ///  A base class for logging functionality which can set up and leave a logging region on the stack.
    /// </summary>
    public abstract partial class Log
    {
        /// <summary>
        /// Log a message with fatal severity in a logger w/ the specifed loggerName
        /// if that logging is enabled.
        /// </summary>
        /// <param name="loggerName"></param>
        /// <param name="message"></param>
        static public void Fatal(string loggerName, string message)
        {
            Message(loggerName, SEVERITY.LOG_FATAL, message);
        }

        /// <summary>
        /// Log a message with error severity in a logger w/ the specifed loggerName
        /// if that logging is enabled.
        /// </summary>
        /// <param name="loggerName"></param>
        /// <param name="message"></param>
        static public void Error(string loggerName, string message)
        {
            Message(loggerName, SEVERITY.LOG_ERROR, message);
        }

        /// <summary>
        /// Log a message with warning severity in a logger w/ the specifed loggerName
        /// if that logging is enabled.
        /// </summary>
        /// <param name="loggerName"></param>
        /// <param name="message"></param>
        static public void Warning(string loggerName, string message)
        {
            Message(loggerName, SEVERITY.LOG_WARNING, message);
        }

        /// <summary>
        /// Log a message with info severity in a logger w/ the specifed loggerName
        /// if that logging is enabled.
        /// </summary>
        /// <param name="loggerName"></param>
        /// <param name="message"></param>
        static public void Info(string loggerName, string message)
        {
            Message(loggerName, SEVERITY.LOG_INFO, message);
        }

        /// <summary>
        /// Log a message with debug severity in a logger w/ the specifed loggerName
        /// if that logging is enabled.
        /// </summary>
        /// <param name="loggerName"></param>
        /// <param name="message"></param>
        static public void Debug(string loggerName, string message)
        {
            Message(loggerName, SEVERITY.LOG_DEBUG, message);
        }

        /// <summary>
        /// Log a message with trace severity in a logger w/ the specifed loggerName
        /// if that logging is enabled.
        /// </summary>
        /// <param name="loggerName"></param>
        /// <param name="message"></param>
        static public void Trace(string loggerName, string message)
        {
            Message(loggerName, SEVERITY.LOG_TRACE, message);
        }

        /// <summary>
        /// Improve info logged on catch block exceptions by formatting string including
        /// the caller type, callerMemberName and caller source code line number.
        /// </summary>
        static public string MakeContextMessage(Type callerType, string callerMemberName, int callerLineNumber, string message)
        {
            return MakeContextMessage(
              (String)null != callerMemberName
              ? callerType + "." + callerMemberName
              : callerType + ".<unspecified>",
              callerLineNumber,
              message);
        }

        static public string MakeContextMessage(string callerDescription, int callerLineNumber, string message)
        {
            return callerDescription + " line " + callerLineNumber + " - " + message;
        }
    }


    /// <summary>
    /// A base scope logging class which enables sub-classes to create a scope guard
    /// which can log when a method or function is entered and left.
    /// In C# however, you can't have a logger w/ the same name as an object in your
    /// code so this doesn't limit you anything as you can use a namespace qualified
    /// type reference if you like.
    /// </summary>
    public class ScopeLoggerBase : IDisposable
    {
        /// <summary>
        /// The name of the logger used to enter and leave scope loggers.
        /// </summary>
        public const string LoggerName = "pwise.SCOPE";

        private string m_functionName;

        /// <summary>
        /// Class constructor provides an entry logging messag in structLogger prefixed w/
        /// "->ENTERED: ". It derives methods are recommended
        /// to supply their name explictly, or to define a default overload
        /// which leverages general language extension and attributes such as
        /// [System.Runtime.CompilerServices.CallerMemberName] to to omit the paramter
        /// when calling the scope logger constructor.
        /// </summary>
        /// <param name="functionName"></param>
        /// <param name="callerLineNumber"></param>
        public ScopeLoggerBase(string functionName, int callerLineNumber)
        {
            m_functionName = functionName;
            string message = "->ENTERED: " + functionName + " line " + callerLineNumber;
            Log.Message(LoggerName, SEVERITY.LOG_TRACE, message);
        }

        /// <summary>
        /// Class constructor for a caller given by its type and member name.
        /// </summary>
        public ScopeLoggerBase(Type callerType, string callerMemberName, int callerLineNumber)
            : this(callerType + "." + (callerMemberName ?? "<unspecified>"), callerLineNumber)
        {
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                string message = "<-LEAVING: " + m_functionName;
                Log.Message(LoggerName, SEVERITY.LOG_TRACE, message);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
