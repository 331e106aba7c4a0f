using System;
using Legacy = Bentley.ProjectWise.Logging;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    ///  A wrapper for ILogger. Provides buffer-size robust managedString version 
    /// of the various logging functions, such as Errorv, Infov, Fatalv, etc.
    /// </summary> 
    internal partial class Logger : ILogger
    {
        #region Implementation 

        private unsafe Legacy::ILogger* m_pLogger;

        /// <summary>
        /// Construct with a valid ILogger
        /// </summary>
        /// <param name="pLogger"></param>
        public unsafe Logger(Legacy::ILogger* pLogger)
        {
            m_pLogger = pLogger;
        }

        /// <summary>
        /// Return the managed pointer.
        /// </summary>
        public virtual unsafe IntPtr Handle
        {
            get
            {
                return (IntPtr)m_pLogger;
            }
        }

        #region Managed Message Logging interface (handles managedStrings for variable arguments case)
        /// <summary>
        /// Log message with an explicit namespace, requires C# 4.0
        /// </summary>
        /// <param name="nameSpace">An explicit namespace</param>
        /// <param name="sev">The message severity.</param>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Messagev(string nameSpace, SEVERITY sev, string format, params object[] args)
        {
            Message(nameSpace, sev, String.Format(format, args));
        }

        /// <summary>
        /// Log message with an explicit namespace, requires C# 4.0
        /// </summary>
        /// <param name="sev">Severity of the message.</param>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Messagev(SEVERITY sev, string format, params object[] args)
        {
            Message(sev, String.Format(format, args));
        }

        /// <summary>
        /// Log a FATAL Message with formatted contents.
        /// </summary>
        /// <param name="msg">thr message to log.</param>
        public virtual void Fatal(string msg)
        {
            Message(SEVERITY.LOG_FATAL, msg);
        }

        /// <summary>
        /// Log a FATAL Message.
        /// </summary>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Fatalv(string format, params object[] args)
        {
            Messagev(SEVERITY.LOG_FATAL, format, args);
        }

        /// <summary>
        /// Log an ERROR Message.
        /// </summary>
        /// <param name="msg"></param>
        public virtual void Error(string msg)
        {
            Message(SEVERITY.LOG_ERROR, msg);
        }

        /// <summary>
        /// Log an ERROR Message.
        /// </summary>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Errorv(string format, params object[] args)
        {
            Messagev(SEVERITY.LOG_ERROR, format, args);
        }

        /// <summary>
        /// Log a WARNING Message.
        /// </summary>
        /// <param name="msg"></param>
        public virtual void Warning(string msg)
        {
            Message(SEVERITY.LOG_WARNING, msg);
        }

        /// <summary>
        /// Log an WARNING Message.
        /// </summary>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Warningv(string format, params object[] args)
        {
            Messagev(SEVERITY.LOG_WARNING, format, args);
        }

        /// <summary>
        /// Log a INFO Message.
        /// </summary>
        /// <param name="msg"></param>
        public virtual void Info(string msg)
        {
            Message(SEVERITY.LOG_INFO, msg);
        }

        /// <summary>
        /// Log an INFO Message.
        /// </summary>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Infov(string format, params object[] args)
        {
            Messagev(SEVERITY.LOG_INFO, format, args);
        }

        /// <summary>
        /// Log a DEBUG Message.
        /// </summary>
        /// <param name="msg"></param>
        public virtual void Debug(string msg)
        {
            Message(SEVERITY.LOG_DEBUG, msg);
        }

        /// <summary>
        /// Log an DEBUG Message.
        /// </summary>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Debugv(string format, params object[] args)
        {
            Messagev(SEVERITY.LOG_DEBUG, format, args);
        }

        /// <summary>
        /// Log a TRACE Message.
        /// </summary>
        /// <param name="msg"></param>
        public virtual void Trace(string msg)
        {
            Message(SEVERITY.LOG_TRACE, msg);
        }

        /// <summary>
        /// Log an TRACE Message.
        /// </summary>
        /// <param name="format">A standard C-style format string.</param>
        /// <param name="args">A parameter list</param>
        public virtual void Tracev(string format, params object[] args)
        {
            Messagev(SEVERITY.LOG_TRACE, format, args);
        }
        #endregion
        #endregion
    }
}
