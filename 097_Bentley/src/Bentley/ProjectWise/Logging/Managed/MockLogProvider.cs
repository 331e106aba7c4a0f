using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Linq;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// This is a very simple mock ILogProvider. Client test code can create an instance of it to collect
    /// messages being logged to loggers. Tests can then make various conditions on the state of messages
    /// which have been logged. 
    /// </summary>
    public class MockLogProvider : LogProviderBase
    {
        #region Nested classes
        /// <summary>
        /// Mock data for a single log entry.
        /// </summary>
        public class LogEntry
        {
            private string m_namespace;
            private SEVERITY m_severity;
            private string m_message;

            /// <summary>
            /// thelogger namespace
            /// </summary>
            public string Namespace { get { return m_namespace; } }

            /// <summary>
            /// The severity of the log entry.
            /// </summary>
            public SEVERITY Severity { get { return m_severity; } }

            /// <summary>
            /// The message in the entry.
            /// </summary>
            public string Message { get { return m_message; } }

            /// <summary>
            /// Construct a new log entry.
            /// </summary>
            /// <param name="nameSpace"></param>
            /// <param name="severity"></param>
            /// <param name="message"></param>
            public LogEntry(string nameSpace, SEVERITY severity, string message)
            {
                m_namespace = nameSpace;
                m_severity = severity;
                m_message = message;
            }
        }

        /// <summary>
        /// Encapsulates expected log entry which can be checked against a LogEntry. 
        /// </summary>
        public class ExpectedLogEntry
        {
            private string m_namespace;
            private SEVERITY m_severity;
            private Regex m_messageRegex;

            /// <summary>
            /// The logger namespace
            /// </summary>
            public string Namespace { get { return m_namespace; } }
            /// <summary>
            /// The severity of the log entry.
            /// </summary>
            public SEVERITY Severity { get { return m_severity; } }
            /// <summary>
            /// A regex which must match against the full message string in the entry
            /// </summary>
            public Regex MessageRegex { get { return m_messageRegex; } }

            /// <summary>
            /// Construct a new log entry w/ the specified parameters.
            /// </summary>
            /// <param name="nameSpace"></param>
            /// <param name="severity"></param>
            /// <param name="messageRegex"></param>
            /// <param name="regexOptions"></param>
            public ExpectedLogEntry(string nameSpace, SEVERITY severity, string messageRegex, RegexOptions regexOptions)
            {
                m_namespace = nameSpace;
                m_severity = severity;
                m_messageRegex = new Regex(messageRegex, regexOptions);
            }

            /// <summary>
            /// Construct with internal defaults for regex options
            /// </summary>
            /// <param name="nameSpace"></param>
            /// <param name="severity"></param>
            /// <param name="messageRegex"></param>
            public ExpectedLogEntry(string nameSpace, SEVERITY severity, string messageRegex)
            {
                m_namespace = nameSpace;
                m_severity = severity;
                m_messageRegex = new Regex(messageRegex);
            }

            /// <summary>
            /// Return true if the supplied LogEntry matches this expected log entry.
            /// </summary>
            /// <param name="logEntry"></param>
            /// <returns></returns>
            public virtual bool IsMatch(LogEntry logEntry)
            {
                if (null != logEntry)
                {
                    if ((m_severity == logEntry.Severity) && (m_namespace == logEntry.Namespace))
                    {
                        // for a complete match the message regex must match the string exactly.
                        var match = m_messageRegex.Match(logEntry.Message);
                        if (match.Success && (match.Value.Length == logEntry.Message.Length))
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        #endregion

        #region Implementaion
        /// <summary>
        /// Default constructor.
        /// </summary>
        public MockLogProvider()
          : base()
        {
            m_isInitialized = false;
            m_options = new Dictionary<string, string>();
            m_log = new List<LogEntry>();
        }

        /// <summary>
        /// Read only access to the collection of logged entries.
        /// </summary>
        public IReadOnlyList<LogEntry> Log
        {
            get { return m_log; }
        }

        /// <summary>
        /// Convenience method retrieves the last entry in the log if any.
        /// </summary>
        public LogEntry LastEntry { get { return m_log.Last(); } }

        /// <summary>
        /// Clear out all entries in the log.
        /// </summary>
        public virtual void ClearLog()
        {
            m_log.Clear();
        }

        /// <summary>
        /// Read only access to the configuration options that have been set.
        /// </summary>
        public IReadOnlyDictionary<string, string> Options
        {
            get { return m_options; }
        }

        /// <summary>
        /// Returns true if successfully initialized.
        /// </summary>
        public bool IsInitialized
        {
            get { return m_isInitialized; }
        }

        /// <summary>
        /// Called by logging providers to initialize the back-end provider.
        /// </summary>
        /// <returns></returns>
        public override int Initialize()
        {
            if (m_isInitialized)
            {
                return -13;
            }

            m_loggers = new HashSet<IntPtr>();
            m_loggerSeverities = new Dictionary<string, SEVERITY>();
            m_isInitialized = true;

            return 0;
        }

        /// <summary>
        /// Called by Logging Providers to uninitialize the provider.
        /// </summary>
        /// <returns></returns>
        public override int Uninitialize()
        {
            if (!m_isInitialized)
            {
                return -13;
            }

            if (0 < m_loggers.Count)
            {
                throw new Exception("There are undestroyed loggers for this provider");
            }

            m_loggers = null;
            m_loggerSeverities = null;
            m_isInitialized = false;

            return 0;
        }

        /// <summary>
        /// Create a new logger corresponding to name space specified. More
        /// than one logger created with the same namespace is allowed.
        /// This API must be internally thread safe as multiple thread may
        /// enter this function concurrently.
        /// m_pLogger is a pointer to a new Logger instance. The managed
        /// wrapper is responsible for deleting when done.
        /// </summary>
        /// <param name="nameSpace">The logger namespace</param>
        /// <param name="pContext">Must be sent back to log calls</param>
        /// <returns>0 for success, LOG_ERROR_* value if unsuccessful</returns>
        public override int CreateLogger(string nameSpace,
                                       ref IntPtr pContext)
        {
            if (m_isInitialized && !string.IsNullOrEmpty(nameSpace))
            {
                pContext = GCHandle.ToIntPtr(GCHandle.Alloc(nameSpace));

                // remember this logger in our set
                // normally the set would be a lot bigger and more complex
                m_loggers.Add(pContext);
                return 0;
            }

            return -13;
        }

        /// <summary>
        /// Destroy the logger specified. By the time this function is called
        /// refcount is 0
        /// </summary>
        /// <param name="pContext">The logger</param>
        /// <returns>LOG_SUCCESS if successful</returns>
        /// <returns>LOG_ERROR_* if not successful</returns>
        public override int DestroyLogger(IntPtr pContext)
        {
            if (!m_isInitialized)
            {
                return -13;
            }

            if (!m_loggers.Remove(pContext))
            {
                return -13;  // logger not found
            }

            GCHandle handle = GCHandle.FromIntPtr(pContext);
            handle.Free();

            return 0;
        }

        /// <summary>
        /// Log a message.
        /// This function cannot handle printf style varargs, take vArgs,
        /// or anything similar. Individual logging facades handle these
        /// cases and generate a fully specified log message.
        /// This function can be called concurrently on multiple threads.
        /// </summary>
        /// <param name="pContext">A logger</param>
        /// <param name="severity">A severity level.</param>
        /// <param name="message">A managedString message.</param>
        /// <returns></returns>
        public override void LogMessage(IntPtr pContext,
                                         SEVERITY severity,
                                         String message)
        {
            if (m_isInitialized)
            {
                string nameSpace;
                if (!m_loggers.Contains(pContext))
                {
                    throw new ArgumentException("Invalid logger context");
                }
                var handle = GCHandle.FromIntPtr(pContext);
                nameSpace = (string)(handle.Target);
                m_log.Add(new LogEntry(nameSpace, severity, message));
            }
        }

        /// <summary>
        /// Set the value of a configuration option.
        /// </summary>
        /// <param name="attribName"></param>
        /// <param name="attribValue"></param>
        /// <returns></returns>
        public override int SetOption(string attribName, string attribValue)
        {
            m_options[attribName] = attribValue;
            return 0;
        }

        /// <summary>
        /// Retrieve the value of an option.
        /// </summary>
        /// <param name="attribName"></param>
        /// <param name="attribValue"></param>
        /// <returns></returns>
        public override int GetOption(string attribName, ref string attribValue)
        {
            if (string.IsNullOrEmpty(attribName))
            {
                return -13;
            }

            return m_options.TryGetValue(attribName, out attribValue)
              ? 0
              : -13;
        }

        /// <summary>
        /// Set the logging level for a specific logger.
        /// </summary>
        /// <param name="nameSpace"></param>
        /// <param name="severity"></param>
        /// <returns>0 = success, or LOG_ERROR_* otherwise</returns>
        public override int SetSeverity(string nameSpace, SEVERITY severity)
        {
            if (m_isInitialized && !string.IsNullOrEmpty(nameSpace))
            {
                m_loggerSeverities[nameSpace] = severity;
                return 0;
            }

            return -13;
        }

        /// <summary>
        /// This method will check the logging state for a specified severity
        /// and namespace and allows quick exit for "uninteresting" logging messages.
        /// Note that this method can be called concurrently by multiple threads.
        /// </summary>
        /// <param name="severity"></param>
        /// <returns></returns>
        public override bool IsSeverityEnabled(IntPtr pContext, SEVERITY severity)
        {
            if (!m_isInitialized)
            {
                throw new InvalidOperationException("Provider is not initialized");
            }

            if (!m_loggers.Contains(pContext))
            {
                throw new ArgumentException("Invalid logger context");
            }

            SEVERITY loggerSeverity = SEVERITY.LOG_FATAL;
            string nameSpace;
            var handle = GCHandle.FromIntPtr(pContext);
            nameSpace = (string)(handle.Target);

            // the logger severity is looked up by logger namespace.
            // if the namespace is not associated w/ a specific logging level then
            // every severity down to LOG_TRACE is enabled.
            return (!m_loggerSeverities.TryGetValue(nameSpace, out loggerSeverity))
                     ? severity >= SEVERITY.LOG_TRACE
                     : severity >= loggerSeverity;
        }

        private HashSet<IntPtr> m_loggers;
        private Dictionary<string, SEVERITY> m_loggerSeverities;
        private bool m_isInitialized;
        private Dictionary<string, string> m_options;
        private List<LogEntry> m_log;


        #endregion
    }

    /// <summary>
    /// Provide same functionality as MockLogProvider, but also automatically register it and take care
    /// of unregistering. Note: since it is intended for unit testing, it's intentions are discourage you 
    /// from leaving this in production code, which will have disastrous consequences. As RAII, it binds 
    /// all mock logger lifetimes to this single instance's lifetime.
    /// </summary>
    public class AutoMockLogProvider : MockLogProvider, IDisposable
    {
        public AutoMockLogProvider()
          : base()
        {
            bool isConstructed = false;
            try
            {
                LoggingConfig.ActivateProvider(this);
                isConstructed = true;
            }
            finally
            {
                if (!isConstructed)
                {
                    base.Dispose(true);
                }
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    LoggingConfig.DeactivateProvider();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                base.Dispose(false);
            }
        }
    }
}
