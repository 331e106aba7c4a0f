using System;
using System.Diagnostics;

namespace BTSTypes.Utilities
{
    /// <summary>
    /// Diagnostic messages of the client library, written to the trace listeners of the application.
    /// </summary>
    internal static class Logger
    {
        public static void Debug(string message, Exception exception)
        {
            Trace.WriteLine(Format(message, exception), "BTSTypes debug");
        }

        public static void Warn(string message, Exception exception)
        {
            Trace.TraceWarning(Format(message, exception));
        }

        private static string Format(string message, Exception exception) =>
            exception == null ? message : message + Environment.NewLine + exception;
    }
}
