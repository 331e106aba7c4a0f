// Stand-in for the maker's Bentley.Logging library (ILogger, SEVERITY, LoggerFactory, LoggerConfig):
// the members that built code calls, handing every message on to log4net.
namespace Bentley.Logging
{
    using System;
    using System.Globalization;
    using log4net;
    using log4net.Core;

    /// <summary>Severity of a log message.</summary>
    public enum SEVERITY
    {
        LOG_FATAL,
        LOG_ERROR,
        LOG_WARNING,
        LOG_INFO,
        LOG_DEBUG,
        LOG_TRACE,

        // The names that DMSServerExtension (109) uses.
        DEBUG = LOG_DEBUG,

        // The names that Bentley.Deliverables.Common uses (added by H12).
        SEVERITY_Fatal = LOG_FATAL,
        SEVERITY_QError = LOG_ERROR,
        SEVERITY_QWarning = LOG_WARNING,
        SEVERITY_QInfo = LOG_INFO,
        SEVERITY_QDebug = LOG_DEBUG,
        SEVERITY_QTR_Always = LOG_TRACE,

        // The names that Bentley.ProjectWise.WCF.PWTransport uses (added by H13).
        SEV_Error = LOG_ERROR,
        SEV_Warning = LOG_WARNING,
        SEV_Debug = LOG_DEBUG,
        SEV_Diagnostic = LOG_TRACE,
    }

    /// <summary>A named logger.</summary>
    public interface ILogger
    {
        bool isSeverityEnabled(SEVERITY sev);
        int message(SEVERITY sev, string msg);
        int message(SEVERITY sev, string msg, params object[] args);
        int message(string nameSpace, SEVERITY sev, string msg);
        int message(string nameSpace, SEVERITY sev, string msg, params object[] args);
        int fatal(string msg);
        int fatal(string msg, params object[] args);
        int error(string msg);
        int error(string msg, params object[] args);
        int warning(string msg);
        int warning(string msg, params object[] args);
        int info(string msg);
        int info(string msg, params object[] args);
        int debug(string msg);
        int debug(string msg, params object[] args);
        int trace(string msg);
        int trace(string msg, params object[] args);
    }

    /// <summary>A provider that the program registers to set up where log messages go.</summary>
    public interface ILogInterface
    {
    }

    /// <summary>Registers the provider of the log output.</summary>
    public static class LoggerConfig
    {
        internal static ILogInterface Registered { get; private set; }

        public static void registerLogInterface(ILogInterface provider)
        {
            Registered = provider;
        }
    }

    /// <summary>Makes named loggers.</summary>
    public static class LoggerFactory
    {
        public static ILogger createLogger(string name)
        {
            return new Log4netLogger(LogManager.GetLogger(typeof(LoggerFactory).Assembly, name));
        }
    }

    internal class Log4netLogger : ILogger
    {
        private readonly ILog m_log;

        public Log4netLogger(ILog log)
        {
            m_log = log;
        }

        private static Level ToLevel(SEVERITY sev)
        {
            switch (sev)
            {
                case SEVERITY.LOG_FATAL: return Level.Fatal;
                case SEVERITY.LOG_ERROR: return Level.Error;
                case SEVERITY.LOG_WARNING: return Level.Warn;
                case SEVERITY.LOG_INFO: return Level.Info;
                case SEVERITY.LOG_DEBUG: return Level.Debug;
                default: return Level.Trace;
            }
        }

        public bool isSeverityEnabled(SEVERITY sev)
        {
            return m_log.Logger.IsEnabledFor(ToLevel(sev));
        }

        public int message(SEVERITY sev, string msg)
        {
            m_log.Logger.Log(typeof(Log4netLogger), ToLevel(sev), msg, null);
            return 0;
        }

        public int message(SEVERITY sev, string msg, params object[] args)
        {
            return message(sev, args == null || args.Length == 0 ? msg : string.Format(CultureInfo.InvariantCulture, msg, args));
        }

        public int message(string nameSpace, SEVERITY sev, string msg)
        {
            return message(sev, nameSpace + ": " + msg);
        }

        public int message(string nameSpace, SEVERITY sev, string msg, params object[] args)
        {
            return message(nameSpace, sev, args == null || args.Length == 0 ? msg : string.Format(CultureInfo.InvariantCulture, msg, args));
        }

        public int fatal(string msg) { return message(SEVERITY.LOG_FATAL, msg); }
        public int fatal(string msg, params object[] args) { return message(SEVERITY.LOG_FATAL, msg, args); }
        public int error(string msg) { return message(SEVERITY.LOG_ERROR, msg); }
        public int error(string msg, params object[] args) { return message(SEVERITY.LOG_ERROR, msg, args); }
        public int warning(string msg) { return message(SEVERITY.LOG_WARNING, msg); }
        public int warning(string msg, params object[] args) { return message(SEVERITY.LOG_WARNING, msg, args); }
        public int info(string msg) { return message(SEVERITY.LOG_INFO, msg); }
        public int info(string msg, params object[] args) { return message(SEVERITY.LOG_INFO, msg, args); }
        public int debug(string msg) { return message(SEVERITY.LOG_DEBUG, msg); }
        public int debug(string msg, params object[] args) { return message(SEVERITY.LOG_DEBUG, msg, args); }
        public int trace(string msg) { return message(SEVERITY.LOG_TRACE, msg); }
        public int trace(string msg, params object[] args) { return message(SEVERITY.LOG_TRACE, msg, args); }
    }
}
