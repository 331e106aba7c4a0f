/*
 * Adapts the Microsoft.Extensions.Logging interface onto the native Bentley logging library. The
 * static constructor registers a log4net provider configured from pwdm.log.xml next to the
 * assembly before any instance exists. Log first checks IsEnabled. It then builds one line from
 * the category, event id, active scope names, formatted text and exception. It splits that line
 * into chunks no longer than the maximum length and writes each chunk. Scopes add themselves to a
 * per-logger list and remove themselves when disposed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Reflection;
using System.Runtime.Versioning;
using Bentley.Logging;
using Bentley.Logging.Provider;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.Common.Logging
{
    /// <summary>
    /// Generic logging class used to wrap around native logging class and implements <see cref="Microsoft.Extensions.Logging.ILogger" /> interface.
    /// </summary>
    internal class BentleyLogger : Microsoft.Extensions.Logging.ILogger
    {
        /// <summary>
        /// Default chunk limit in characters; a constructor argument of zero or less disables
        /// splitting.
        /// </summary>
        private const int c_maxMessageLength = 1000;

        protected readonly int m_maxMessageLength;

        static BentleyLogger()
        {
            var log4netProvider = new Log4netProvider(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "pwdm.log.xml"));
            LoggerConfig.registerLogInterface(log4netProvider);
        }

        [SuppressMessage("ReSharper", "AssignNullToNotNullAttribute", Justification = "There's no issue with null values.")]
        internal BentleyLogger(string categoryName = null, int maxMessageLength = c_maxMessageLength)
        {
            m_maxMessageLength = maxMessageLength;
            m_categoryName = categoryName;
            // Every instance shares the PWDM root logger; the category only appears inside the
            // message text.
            m_logger = LoggerRegistry.CreateLogger(m_categoryNameRoot);
        }

        /// <summary>
        /// Continuation chunks start on a new line with three spaces, so a split message reads as
        /// one indented block in the log.
        /// </summary>
        protected string PreprocessMessageChunk(string chunk, int index)
        {
            if (index > 0)
            {
                return Environment.NewLine + "   " + chunk;
            }
            else
            {
                return chunk;
            }
        }

        /// <summary>
        /// Swallows any exception from the native logger so a failing log write does not reach the
        /// caller.
        /// </summary>
        protected virtual void WriteMessage(LogLevel logLevel, string message)
        {
            if (logLevel == LogLevel.None)
            {
                return;
            }

            try
            {
                m_logger.message(LogLevelToSeverity(logLevel), message);
            }
#pragma warning disable CC0004 // Catch block cannot be empty, By design - cap.NET - can choke here sometimes.
            catch(Exception)
            {
            }
#pragma warning restore CC0004
        }

        /// <summary>
        /// None and any undefined level throw ArgumentOutOfRangeException, which is why IsEnabled
        /// and WriteMessage check for None before calling this.
        /// </summary>
        private SEVERITY LogLevelToSeverity (LogLevel logLevel)
        {
            switch (logLevel)
            {
                case LogLevel.Trace:
                    return SEVERITY.SEVERITY_QTR_Always;
                case LogLevel.Debug:
                    return SEVERITY.SEVERITY_QDebug;
                case LogLevel.Information:
                    return SEVERITY.SEVERITY_QInfo;
                case LogLevel.Warning:
                    return SEVERITY.SEVERITY_QWarning;
                case LogLevel.Error:
                    return SEVERITY.SEVERITY_QError;
                case LogLevel.Critical:
                    return SEVERITY.SEVERITY_Fatal;
                default:
                    throw new ArgumentOutOfRangeException(nameof(logLevel), logLevel, null);
            }
        }

        /// <summary>
        /// Recursively halves an over-long message, preferring a newline boundary. Example with a
        /// limit of 1000 and a 2400-character message: search for a newline from index 1200 onward;
        /// if there is none, search backward from 1200; if there is still none, or it is at index
        /// 0, cut at 1200. Each half is trimmed and split again until every piece is at most 1000
        /// characters.
        /// </summary>
        public IEnumerable<string> SplitMessage(string message)
        {
            // Empty or whitespace-only input, including whitespace left over after a split, yields
            // no chunk at all.
            if (string.IsNullOrWhiteSpace(message))
            {
                yield break;
            }

            message = message.Trim();
            int messageLength = message.Length;

            if (m_maxMessageLength <= 0 || messageLength <= m_maxMessageLength)
            {
                yield return message;
            }
            else
            {
                int nearestNewLine = message.IndexOf(Environment.NewLine, messageLength / 2, StringComparison.InvariantCultureIgnoreCase);
                if (nearestNewLine == -1 || nearestNewLine == message.Length - 1)
                {
                    nearestNewLine = message.LastIndexOf(Environment.NewLine, messageLength / 2, StringComparison.InvariantCultureIgnoreCase);
                }

                // Index 0 would make the first half empty and recurse on the whole message
                // forever, so 0 or -1 falls back to the midpoint.
                if (nearestNewLine <= 0)
                {
                    nearestNewLine = messageLength / 2;
                }

                foreach (string subMessage in SplitMessage(message.Substring(0, nearestNewLine)))
                {
                    yield return subMessage;
                }

                foreach (string subMessage in SplitMessage(message.Substring(nearestNewLine)))
                {
                    yield return subMessage;
                }
            }
        }

        public virtual bool IsEnabled(LogLevel logLevel)
        {
            if (logLevel == LogLevel.None)
            {
                return false;
            }

            return m_logger.isSeverityEnabled(LogLevelToSeverity(logLevel));
        }

        public virtual void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
        {
            if (!IsEnabled(logLevel))
            {
                return;
            }

            string message = string.Empty;

            // Add category name
            if (m_categoryName != null)
            {
                message += $"[{m_categoryName}] ";
            }

            // Add EventId
            message += $"[{eventId}] ";

            // Add Scope
            AddActiveScopes(ref message);

            message += formatter(state, exception);

            if (exception != null)
            {
                message += ", Exception: " + exception;
            }

            int index = 0;
            foreach (string messageChunk in SplitMessage(message))
            {
                WriteMessage(logLevel, PreprocessMessageChunk(messageChunk, index++));
            }
        }

        private void AddActiveScopes(ref string message)
        {
            // The list is locked here and in TemporaryLoggerScope, so names are read while no
            // scope is being added or removed.
            lock (m_activeScopes)
            {
                foreach (TemporaryLoggerScope scope in m_activeScopes)
                {
                    message += $"[{scope.ScopeName}] ";
                }
            }
        }

        /// <summary>
        /// A null state gives a scope with an empty name, which still adds "[] " to every message
        /// logged while it is open.
        /// </summary>
        public IDisposable BeginScope<TState>(TState state)
        {
            return new TemporaryLoggerScope(m_activeScopes, state?.ToString() ?? string.Empty);
        }

        private readonly string m_categoryName;
        private const string m_categoryNameRoot = "PWDM";
        private Bentley.Logging.ILogger m_logger;
        private readonly IList<TemporaryLoggerScope> m_activeScopes = new List<TemporaryLoggerScope>();

        /// <summary>
        /// Registers itself in the owning logger's scope list on construction and unregisters on
        /// the first Dispose; later Dispose calls do nothing.
        /// </summary>
        private class TemporaryLoggerScope : IDisposable
        {
            private readonly IList<TemporaryLoggerScope> m_activeScopesList;

            public string ScopeName { get; }

            public TemporaryLoggerScope(IList<TemporaryLoggerScope> activeList, string scope)
            {
                m_activeScopesList = activeList;
                ScopeName = scope;
                lock(m_activeScopesList)
                {
                    m_activeScopesList.Add(this);
                }
            }

            private bool m_disposedValue = false;

            /// <summary>
            /// There is no finalizer, so removal happens only through Dispose(true); an undisposed
            /// scope stays in the list and keeps tagging messages.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (!m_disposedValue)
                {
                    if (disposing)
                    {
                        lock (m_activeScopesList)
                        {
                            m_activeScopesList.Remove(this);
                        }
                    }

                    m_disposedValue = true;
                }
            }

            // This code added to correctly implement the disposable pattern.
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }
        }
    }
}
