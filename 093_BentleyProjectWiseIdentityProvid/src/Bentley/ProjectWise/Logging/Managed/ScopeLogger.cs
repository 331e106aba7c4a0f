using System.Runtime.CompilerServices;

namespace Bentley.ProjectWise.Logging.Managed
{
    /// <summary>
    /// Managed ScopeLogger. Used for logging entrance and exit messages at trace levels.
    /// </summary>
    internal class ScopeLogger : Utils.ScopeLoggerBase
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="callerType">Type of the caller function.</param>
        /// <param name="callerMemberName">Name of the calling function.</param>
        /// <param name="callerLineNumber">Line number of the calling function.</param>
        public ScopeLogger(System.Type callerType, [CallerMemberName] string callerMemberName = null, [CallerLineNumber] int callerLineNumber = 0)
            : base(callerType, callerMemberName, callerLineNumber)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="functionName">Name of the calling function.</param>
        /// <param name="callerLineNumber">Line number of the calling function.</param>
        public ScopeLogger(string functionName, [CallerLineNumber] int callerLineNumber = 0) : base(functionName,callerLineNumber)
        {
        }

    }
}
