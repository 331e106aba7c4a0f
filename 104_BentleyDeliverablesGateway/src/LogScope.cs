using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes;
using Microsoft.Extensions.DependencyInjection;
using WSGSharp;
using Microsoft.Extensions.Logging;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Logging;

namespace Bentley.Deliverables.Gateway
{
    /// <summary>
    /// Provides logging capabilities for debugging and production logging
    /// </summary>
    /// <remarks>
    /// Use as follows:
    ///  * Create a LogScope with a category (per your functional scope) (e.g. logScope)
    ///  * Use ToString to write long form output to your log file
    ///  * Start a root scope with a string to in the form: 
    ///                 var root = logScope.Start("Description of what your scope is doing")
    ///  * Add any sub scopes required
    ///                 var sub = root.CreateScope("Description of a smaller scope");
    ///                 sub.Log("A line to log");
    /// </remarks>
    public class LogScope : IDisposable
    {
        private readonly Microsoft.Extensions.Logging.ILogger m_logger;
        private readonly string m_category;
        private readonly IDisposable m_loggerScopeDisposable;

        private Scope m_root = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="LogScope"/> class.
        /// </summary>
        /// <param name="category">The category.</param>
        public LogScope(string category)
        {
            m_logger = Bentley.Deliverables.Common.DependencyInjection.ServiceProviderInstance.Instance.GetRequiredService<ILogger<LogScope>>();
            m_loggerScopeDisposable = m_logger.BeginScope<string>(category);
            m_category = category;
        }

        /// <summary>
        /// Returns a multi-line printable representation of the whole Log
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return m_root == null ? "" : m_root.CreateString(0);
        }

        /// <summary>
        /// Start a root scope with a string in the form Start("[Method called] Your description of batch job")
        /// </summary>
        /// <param name="scopeName">The scope name.</param>
        /// <returns></returns>
        public ILogContext Start(string scopeName)
        {
            m_root = new Scope(0, scopeName, m_logger);

            m_logger.LogInformation(m_root.CreateString(0));

            return m_root;
        }

        /// <summary>
        /// Abstract base class for a single line of output
        /// </summary>
        private abstract class LogEntryBase : ILogEntry
        {
            private readonly int m_threadId;
            private readonly DateTime m_startDate;
            public abstract string Label { get; }

            /// <summary>
            /// Base constructor for Log entries - each one needs to know when it was instantiated for logging/debug purposes
            /// </summary>
            protected LogEntryBase()
            {
                m_threadId = Thread.CurrentThread.ManagedThreadId;
                m_startDate = DateTime.Now;
            }

            /// <summary>
            /// Prints the form: "[RequestGateway] {indent}{Label}"
            /// </summary>
            /// <param name="indent">The indentation depth</param>
            /// <returns>Printable string representation of the this entry with proposed indentation</returns>
            public virtual string CreateString(int indent)
            {
                string date = Logger.IsEnabled(LogLevel.Trace) ? "" : FormattableString.Invariant($":{m_startDate:T}");
                int spaces = 4 * indent;
                return $"[RequestGateway{date}] {new string(' ', spaces)}{Label}";
            }
        }

        /// <summary>
        /// Represents a single line in a LogScope output 
        /// </summary>
        private class LogLine : LogEntryBase
        {
            private readonly string m_line;

            /// <summary>
            /// Initializes a new instance of the <see cref="LogLine"/> class.
            /// </summary>
            /// <param name="line">The line.</param>
            public LogLine(string line)
            {
                m_line = line;
            }

            /// <summary>
            /// Gets the label.
            /// </summary>
            /// <value>
            /// The label.
            /// </value>
            public override string Label => m_line;
        }

        /// <summary>
        /// Represents a collapsable scope of log entries
        /// </summary>
        private class Scope : LogEntryBase, ILogContext
        {
            private readonly Microsoft.Extensions.Logging.ILogger m_logger;
            private readonly string m_title;
            private readonly int m_indent;

            private readonly List<ILogEntry> m_children = new List<ILogEntry>();
            /// <summary>
            /// Initializes a new instance of the <see cref="Scope"/> class.
            /// </summary>
            /// <param name="indent">The indent.</param>
            /// <param name="title">The title.</param>
            /// <param name="logger"></param>
            public Scope(int indent, string title, Microsoft.Extensions.Logging.ILogger logger)
            {
                m_logger = logger;
                m_title = title;
                m_indent = indent;
            }

            /// <summary>
            /// Utility method to synchronize adding children to this Scope
            /// </summary>
            /// <param name="entry">The entry.</param>
            private void AddChild(LogEntryBase entry)
            {
                lock (this)
                {
                    m_children.Add(entry);
                }
                m_logger.LogTrace(entry.CreateString(m_indent+1));
            }


            /// <summary>
            /// Creates and entry for the provided line and adds to the collection.
            /// </summary>
            /// <param name="line">The line.</param>
            public void Log(string line)
            {
                var child = new LogLine(line);
                AddChild(child);
            }

            /// <summary>
            /// Creates a log line with embedded format parameters
            /// </summary>
            /// <param name="line"></param>
            /// <param name="args"></param>
            public void Log(string line, params object[] args)
            {
                Log(string.Format(line, args));
            }

            /// <summary>
            /// Creates a child for the given scope name and adds it to the collection.
            /// </summary>
            /// <param name="scopeName">Name of the scope.</param>
            /// <returns></returns>
            public ILogContext CreateScope(string scopeName)
            {
                var child = new Scope(m_indent + 1, scopeName, m_logger);
                AddChild(child);
                return child;
            }
            public ILogContext CreateScope(string scopeName, params object[] args)
            {
                return CreateScope(string.Format(scopeName, args));
            }

            /// <summary>
            /// Creates a child for executing multiple requests and adds it to the collection.
            /// </summary>
            /// <param name="title"></param>
            /// <param name="requests">The requests.</param>
            /// <returns></returns>
            public IMultipleRequestContext StartMultipleRequestScope(string title, params ICrudRequestMessage[] requests)
            {
                IMultipleRequestContext context = new MultipleRequestScope(m_indent + 1, title, m_logger);
                AddChild(context as LogEntryBase);
                if (requests != null)
                {
                    foreach (ICrudRequestMessage request in requests)
                    {
                        context.Add(request);
                    }
                }
                return context;
            }

            /// <summary>
            /// Gets the label.
            /// </summary>
            public override string Label => m_title;

            /// <summary>
            ///  Prints the children and the label.
            /// </summary>
            /// <param name="indent">The indentation depth</param>
            /// <returns>Printable string representation of the this entry and all children with proposed indentation</returns>
            public override string CreateString(int indent)
            {
                if (Logger.IsEnabled(LogLevel.Trace)) return base.CreateString(indent);
                List<ILogEntry> children;
                lock (m_children)
                {
                    children = new List<ILogEntry>(m_children);
                }
                var lines = children.Select(a => a.CreateString(indent + 1)).ToList();
                lines.Insert(0, base.CreateString(indent));
                return string.Join(Environment.NewLine, lines);
            }
        }

        /// <summary>
        /// Represents a collapsable scope which is used to execute multiple requests.  (Allows splitting groups of requests into smaller batch requests for efficiency)
        /// </summary>
        private class MultipleRequestScope : Scope, IMultipleRequestContext
        {
            private LinkedList<List<ICrudRequestMessage>> m_chunks = new LinkedList<List<ICrudRequestMessage>>();
            private int m_minChunkSize = -1;

            /// <summary>
            /// Initializes a new instance of the <see cref="MultipleRequestScope"/> class.
            /// </summary>
            /// <param name="indent">The indent.</param>
            /// <param name="title"></param>
            public MultipleRequestScope(int indent, string title, Microsoft.Extensions.Logging.ILogger logger) : base(indent, $"Execute Requests ({title})", logger)
            {
            }


            /// <summary>
            /// Adds a request and logs the type name.
            /// </summary>
            /// <param name="request">The request.</param>
            public void Add(ICrudRequestMessage request)
            {
                lock (this)
                {
                    if (!m_chunks.Any())
                    {
                        m_chunks.AddFirst(new List<ICrudRequestMessage>());
                    }

                    m_chunks.Last.Value.Add(request);
                }
                Log(request.GetType().FullName);
            }

            /// <summary>
            /// Returns true if any requests have been added.
            /// </summary>
            /// <returns></returns>
            public bool Any()
            {
                lock (this)
                {
                    return m_chunks.Any();
                }
            }

            /// <summary>
            /// Executes all added requests and returns the results.
            /// </summary>
            /// <param name="repository"></param>
            /// <returns></returns>
            public IEnumerable<object> Execute(IRepository repository)
            {
                List<object> accumulatedResults = new List<object>();
                LinkedList<List<ICrudRequestMessage>> requests;
                lock (this)
                {
                    if (!m_chunks.Any())
                    {
                        return accumulatedResults;
                    }
                    requests = m_chunks;
                    m_chunks = new LinkedList<List<ICrudRequestMessage>>();
                }

                if (!requests.Last.Value.Any())
                {
                    requests.RemoveLast();
                }

                var totalChunks = requests.Count;

                if (totalChunks > 1)
                {
                    Log("Executing requests ({0} requests in {1} chunks)", requests.Select(v => v.Count).Sum(), totalChunks);
                }

                var i = 1;

                for (var current = requests.First; current != null; current = current.Next, ++i)
                {
                    Log("Executing requests - part {0} ({1} requests)", i, current.Value.Count);
                    accumulatedResults.AddRange(repository.ExecuteMultipartRequest(current.Value));
                }
                return accumulatedResults;
            }


            /// <summary>
            /// Executes all added requests asynchronously
            /// </summary>
            /// <param name="repository"></param>
            /// <returns></returns>
            public async Task<IEnumerable<object>> ExecuteAsync(Repository repository)
            {
                if (!Any())
                {
                    return null;
                }

                return await Task.Run(() => Execute(repository)).ConfigureAwait(continueOnCapturedContext: false);
            }

            /// <summary>
            /// Optionally allow this class to split up requests into smaller sizes if required by a server limitation.
            /// </summary>
            /// <param name="approximateChunkSize">The threshold size</param>
            public void SetCanSplit(int approximateChunkSize)
            {
                lock (this)
                {
                    m_minChunkSize = approximateChunkSize;
                }
            }

            /// <summary>
            /// Optionally, signal that it is okay to stop adding requests to the batch (if a certain minimum requirement has been met)
            /// </summary>
            public void MarkMilestone()
            {
                lock (this)
                {
                    if (m_minChunkSize <= 0 || !m_chunks.Any())
                        return;

                    if (m_chunks.Last.Value.Count < m_minChunkSize)
                        return;

                    m_chunks.AddLast(new List<ICrudRequestMessage>());
                }
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposedValue)
            {
                if (disposing)
                {
                    if (m_loggerScopeDisposable != null)
                        m_loggerScopeDisposable.Dispose();
                }

                m_disposedValue = true;
            }
        }


        bool m_disposedValue = false;
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
    }

    public static class LogContextHelper
    {
        public static ILogContext CreateProjectScope(this ILogContext context, string scopeName, string bentleyConnectKey)
        {
            return context.CreateScope("{0} ({1})", scopeName, bentleyConnectKey);
        }

        public static ILogContext CreatePWProjectScope(this ILogContext context, string scopeName, int projectId)
        {
            return context.CreateScope("{0} ({1})", scopeName, projectId);
        }

        public static ILogContext CreateTransmittalScope(this ILogContext context, string scopeName, PackageId transmittalUri)
        {
            return context.CreateScope("{0} ({1})", scopeName, transmittalUri);
        }

        public static void LogInvariant(this ILogContext context, FormattableString message)
        {
            context.Log(message.ToString(System.Globalization.CultureInfo.InvariantCulture));
        }
    }
}
