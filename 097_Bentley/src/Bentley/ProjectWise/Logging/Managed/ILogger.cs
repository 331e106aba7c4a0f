using System;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// Managed logger interface. Provides severity checks and message logging
    /// with plain and formatted messages.
    /// </summary>
    public interface ILogger
    {
        /// <summary>
        /// The native logger pointer.
        /// </summary>
        IntPtr Handle { get; }

        /// <summary>
        /// Returns true if messages of the specified severity are logged.
        /// </summary>
        /// <param name="sev"></param>
        /// <returns></returns>
        bool IsSeverityEnabled(SEVERITY sev);

        /// <summary>
        /// Log a message with an explicit namespace.
        /// </summary>
        /// <param name="nameSpace"></param>
        /// <param name="sev"></param>
        /// <param name="msg"></param>
        void Message(string nameSpace, SEVERITY sev, string msg);

        /// <summary>
        /// Log a message.
        /// </summary>
        /// <param name="sev"></param>
        /// <param name="msg"></param>
        void Message(SEVERITY sev, string msg);

        /// <summary>
        /// Log a formatted message with an explicit namespace.
        /// </summary>
        void Messagev(string nameSpace, SEVERITY sev, string format, params object[] args);

        /// <summary>
        /// Log a formatted message.
        /// </summary>
        void Messagev(SEVERITY sev, string format, params object[] args);

        void Fatal(string msg);
        void Fatalv(string format, params object[] args);
        void Error(string msg);
        void Errorv(string format, params object[] args);
        void Warning(string msg);
        void Warningv(string format, params object[] args);
        void Info(string msg);
        void Infov(string format, params object[] args);
        void Debug(string msg);
        void Debugv(string format, params object[] args);
        void Trace(string msg);
        void Tracev(string format, params object[] args);
    }
}
