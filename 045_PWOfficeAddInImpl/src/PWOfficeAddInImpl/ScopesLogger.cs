/*
 * Writes indented enter and leave trace lines around method scopes, and sends every log message
 * through one native logging entry point with a severity. Creating a ScopesLogger reads the
 * calling method from the stack, logs an arrow line indented by a per-thread depth and increments
 * that depth. Dispose decrements the depth and logs the matching exit line, so an instance is
 * meant to be disposed on the thread that created it, as in a using block. The exception helpers
 * log a one-line message at the chosen severity, followed by the full exception text at debug.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Extensibility;

using Microsoft.Office.Core;
using Microsoft.Win32;

using System.Reflection;
using Microsoft.Office.Interop.Excel;

namespace PWOfficeAddInImpl
{
//	------------------------------------------------------------------------------------------ 
//  ScopesLogger
//	------------------------------------------------------------------------------------------ 
	public class ScopesLogger:IDisposable
	{
		/// <summary>
		/// Each thread has its own depth, so scopes on different threads do not shift each other's
		/// indentation.
		/// </summary>
		[ThreadStatic] 
		private static int level=0;
		#region ctors

		public ScopesLogger()
		{ 
			StackTrace stackTrace=new StackTrace();
			// Frame 1 is the method that called this constructor; on either early return _where
			// stays null, so Dispose logs nothing and leaves the depth unchanged.
			if (stackTrace.FrameCount<2) return;
			MethodBase mb=stackTrace.GetFrame(1).GetMethod(); 
			if (null==mb) return;
			// A caller Bar in class Foo gives "Foo.Bar"; a method with no declaring type gives
			// ".Bar".
			if (null!=mb.DeclaringType) _where=mb.DeclaringType.Name;
			_where+="."; 
			_where+=mb.Name;
			WriteTrace(new String(' ',level)+"-> "+_where);
			level++;
		}
		#endregion ctors
		#region IDisposable Members
		public void Dispose()
		{
			if (!String.IsNullOrEmpty(_where))
			{
				level--;
				WriteTrace(new String(' ',level)+"<- "+_where);
			}
		}
		#endregion
		/// <summary>
		/// Null when the constructor returned early.
		/// </summary>
		private readonly String _where;
		public ScopesLogger ParamTrace(String prmName, String prmValue)
		{
			if (!String.IsNullOrEmpty(prmName)) WriteTrace(new String(' ',level)+"- Parameter: "+prmName+" = '"+prmValue+"'");
			// Returns this so it can chain after construction; at depth 0 the entry line has no
			// indent, while parameter lines get one space because the depth was already raised.
			return this;
		}
		public void ContextTrace(String sMessage)
		{
			WriteTrace(new String(' ',level)+"- "+sMessage);
		}
		public void ContextInfo(String sMessage)
		{
			// Uses no indentation; with a null _where the text starts with ", ".
			WriteInfo(_where+", "+sMessage);
		}
		/// <summary>
		/// Write message to the log with the given severity
		/// </summary>
		/// <param name="messageType">Severity of the message</param>
		/// <param name="message">Message text to write</param>
		/// <returns>Operation status</returns>
		[DllImport("..\\idodmacl.dll",CharSet=CharSet.Unicode,
			 CallingConvention=CallingConvention.Winapi,EntryPoint="odmaClient_writeLogMessageW")]
		public static extern uint WriteLogMessage(LOGGER_SEVERITY messageType, String message);

		public static void WriteTrace(String sMessage)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_TRACE, sMessage);
		}
		public static void WriteDebug(String sMessage)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_DEBUG, sMessage);
		}
		public static void WriteInfo(String sMessage)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_INFO, sMessage);
		}
		public static void WriteError(String sMessage)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_ERROR, sMessage);
		}
		public static void WriteWarning(String sMessage)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_WARNING, sMessage);
		}
		// utility methods to write ErrorExceptions
		public static void WriteErrorException(Exception ex, String sComment)
		{
			// The summary goes at the caller's severity, and the full exception with its stack
			// trace goes at debug.
			WriteLogMessage(LOGGER_SEVERITY.LOG_ERROR, sComment+": "+ex.Message);
			WriteLogMessage(LOGGER_SEVERITY.LOG_DEBUG, ex.ToString());
		}
		public static void WriteWarnException(Exception ex, String sComment)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_WARNING, sComment+": "+ex.Message);
			WriteLogMessage(LOGGER_SEVERITY.LOG_DEBUG, ex.ToString());
		}
		public static void WriteInfoException(Exception ex, String sComment)
		{
			WriteLogMessage(LOGGER_SEVERITY.LOG_INFO, sComment+": "+ex.Message);
			WriteLogMessage(LOGGER_SEVERITY.LOG_DEBUG, ex.ToString());
		}
	}
}
