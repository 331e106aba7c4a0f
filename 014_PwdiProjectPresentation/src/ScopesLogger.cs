/*
 * Traces entry and exit of the calling method as "->" and "<-" lines, indented by a per-thread
 * depth counter raised on construction and lowered on disposal.
 */
using System;
using System.Diagnostics;
using DmsApi.Interfaces;
using PwdiProjectPresentationDms;

namespace PwdiProjectPresentation
{
	public class ScopesLogger : IDisposable
	{
		public ScopesLogger()
		{
			var stackTrace = new StackTrace();
			if (stackTrace.FrameCount < 2)
			{
				return;
			}

			// Frame 1 is the method that constructed this logger, frame 0 being the constructor
			// itself.
			var method = stackTrace.GetFrame(1).GetMethod();
			if (method == null)
			{
				return;
			}

			if (method.DeclaringType != null)
			{
				_where = method.DeclaringType.Name;
			}

			_where += ".";
			_where += method.Name;
			((ILogger)Dms.Provider).WriteTrace(new string(' ', level) + "->" + _where);
			level++;
		}

		public void Dispose()
		{
			if (!string.IsNullOrEmpty(_where))
			{
				((ILogger)Dms.Provider).WriteTrace(new string(' ', level) + "<-" + _where);
				level--;
			}
		}

		private readonly string _where;

		[ThreadStatic]
		private static int level;
	}
}
