/*
 * Builds a tree of timestamped log entries, rooted at the Scope that Start creates, and writes
 * each entry to Trace as it is added. ToString renders the tree and appends recent Start messages
 * for the same category, which come from a static history shared by every LogScope instance.
 * MultipleRequestScope queues CRUD requests in chunks and runs each chunk as one multipart request
 * on a Repository, with milestones deciding where a new chunk begins.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Dynamic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using WSGSharp;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
	/// <summary>
	/// Passes 10 as the LimitedQueue base argument.
	/// </summary>
	internal class LogHistory : LimitedQueue<String>
	{
		public LogHistory()
			: base(10)
		{
		}
	}

	public class LogScope
	{
		readonly string m_category;
		Scope m_root;

		public LogScope(string category)
		{
			m_category = category;
		}

		/// <summary>
		/// Static, so every LogScope with the same category shares one history; the dictionary
		/// itself is the lock for lookups.
		/// </summary>
		private static readonly Dictionary<string, LogHistory> s_history = new Dictionary<string, LogHistory>();

		public override string ToString()
		{
			// Before Start is called there is no tree to render.
			if (m_root == null) return "";
			string text = m_root.CreateString(0);
			var context = GetHistory();
			// Locks the same history object that EnsureRegistered locks while enqueuing, so the
			// join does not race with other threads.
			lock (context)
			{
				// Only for > 1, since 1 is the current context.
				if (context.Count > 1) text =
					string.Format("{0}{1}- - - CONTEXT - - -{1}{2}", text, Environment.NewLine, string.Join(Environment.NewLine, context));
			}
			return text;
		}

		public ILogContext Start(string scopeName)
		{
			// Calling Start again replaces the root, and earlier entries are no longer rendered by
			// ToString.
			m_root = new Scope(0, scopeName);
			EnsureRegistered(scopeName);
			Trace.WriteLine(m_root.CreateString(0));
			return m_root;
		}

		private LogHistory GetHistory()
		{
			lock (s_history)
			{
				if (!s_history.ContainsKey(m_category))
				{
					s_history.Add(m_category, new LogHistory());
				}
				return s_history[m_category];
			}
		}

		private void EnsureRegistered(string scopeName)
		{
			// Produces the thread id, a sortable timestamp and the scope name, e.g. "[7/<sortable
			// time>] Sync".
			var msg = string.Format("[{0}/{2:s}] {1}", Thread.CurrentThread.ManagedThreadId, scopeName, DateTime.Now);
			var history = GetHistory();
			lock (history)
			{
				history.Enqueue(msg);
			}
		}

		abstract class LogEntryBase : ILogEntry
		{
			readonly int m_threadId;
			readonly DateTime m_startDate;

			protected LogEntryBase()
			{
				m_threadId = Thread.CurrentThread.ManagedThreadId;
				m_startDate = DateTime.Now;
			}

			virtual public String CreateString(int indent)
			{
				// Four spaces per level; the thread id is right-aligned in six characters, so at
				// indent 2 the label follows eight spaces.
				var indentString = indent * 4;
				return string.Format("[{0,6}/{1:s}] {2}{3}", m_threadId, m_startDate, new string(' ', indentString), Label);
			}

			public abstract string Label { get; }
		}

		class Scope : LogEntryBase, ILogContext
		{
			readonly List<ILogEntry> m_children = new List<ILogEntry>();
			readonly string m_title;
			readonly int m_indent;

			public Scope(int indent, string title)
			{
				m_title = title;
				m_indent = indent;
			}

			void AddChild(LogEntryBase entry)
			{
				lock (this)
				{
					m_children.Add(entry);
				}
				// Written to Trace at add time, so a nested scope's line appears before any of its
				// children.
				Trace.WriteLine(entry.CreateString(m_indent + 1));
			}

			public void Log(string line, params object[] args)
			{
				var entry = new LogLine(line, args);
				AddChild(entry);
			}

			public ILogContext CreateScope(string scopeName, params object[] args)
			{
				var entry = new Scope(m_indent + 1, string.Format(scopeName, args));
				AddChild(entry);
				return entry;
			}

			public IMultipleRequestContext StartMultipleRequestScope(string title, params ICrudRequestMessage[] requests)
			{
				var entry = new MultipleRequestScope(m_indent + 1, title);
				AddChild(entry);
				if (requests != null)
				{
					foreach (var request in requests)
					{
						entry.Add(request);
					}
				}
				return entry;
			}

			public override string Label
			{
				get { return m_title; }
			}

			public override string CreateString(int indent)
			{
				List<ILogEntry> children;
				lock (m_children)
				{
					// Copies the children under lock and renders them outside it; children are
					// always drawn one level deeper than the indent passed in, not by m_indent.
					children = new List<ILogEntry>(m_children);
				}
				var lines = children.Select(a => a.CreateString(indent + 1)).ToList();
				lines.Insert(0, base.CreateString(indent));
				return string.Join(Environment.NewLine, lines);
			}
		}

		class MultipleRequestScope : Scope, IMultipleRequestContext
		{
			LinkedList<List<ICrudRequestMessage>> m_chunks = new LinkedList<List<ICrudRequestMessage>>();

			/// <summary>
			/// Stays at -1, which disables splitting, until SetCanSplit sets a positive size.
			/// </summary>
			int m_minChunkSize = -1;

			public MultipleRequestScope(int indent, string title)
				: base(indent, string.Format("Execute Requests ({0})", title))
			{
			}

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
				// Each queued request is also logged as a child line with its type name.
				Log(request.GetType().FullName);
			}

			public Boolean Any()
			{
				lock (this) return m_chunks.Any();
			}

			public IEnumerable<object> Execute(Repository repository)
			{
				var results = new List<object>();
				LinkedList<List<ICrudRequestMessage>> chunks;
				lock (this)
				{
					// Swaps in a fresh list under the lock so later Adds start a new batch while
					// this batch runs outside the lock.
					if (!m_chunks.Any()) return results;
					chunks = m_chunks;
					m_chunks = new LinkedList<List<ICrudRequestMessage>>();
				}
				// A trailing empty chunk exists when MarkMilestone ran with no Add after it.
				if (!chunks.Last.Value.Any()) chunks.RemoveLast();
				var chunkCount = chunks.Count;
				if (chunkCount > 1) Log("Executing requests ({0} requests in {1} chunks)", chunks.Sum(v => v.Count), chunkCount);
				var partCount = 1;
				for (var node = chunks.First; node != null; node = node.Next)
				{
					Log("Executing requests - part {0} ({1} requests)", partCount++, node.Value.Count);
					// Results are concatenated in chunk order.
					results.AddRange(repository.ExecuteMultipartRequest(node.Value));
				}
				return results;
			}
			// Helper async methods, to be used by ExecuteAsync() method callers. This is necessary to avoid having to use await from within a lock.
			public async Task<IEnumerable<object>> ExecuteAsync(Repository repository)
			{
				// Returns null, not an empty list, when nothing is queued.
				if (!Any()) return null;
				return await Task.Run(() => Execute(repository)).ConfigureAwait(false);
			}


			public void SetCanSplit(int approximateChunkSize)
			{
				lock (this) m_minChunkSize = approximateChunkSize;
			}

			public void MarkMilestone()
			{
				lock (this)
				{
					if (m_minChunkSize <= 0 || !m_chunks.Any())
					{
						return;
					}
					// With a size of 50, a last chunk holding 50 opens a new chunk, while one
					// holding 49 keeps growing.
					if (m_chunks.Last.Value.Count >= m_minChunkSize)
					{
						m_chunks.AddLast(new List<ICrudRequestMessage>());
					}
				}
			}
		}

		class LogLine : LogEntryBase
		{
			readonly string m_line;

			public LogLine(string line, params object[] args)
			{
				// The message is formatted once, when the entry is created.
				m_line = string.Format(line, args);
			}

			public override string Label
			{
				get
				{
					return m_line;
				}
			}
		}
	}
}
