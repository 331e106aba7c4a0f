/*
 * Thin subclass of Utils.ScopeLoggerBase. Its two constructors forward either a caller type or a
 * function name, plus call-site information that the compiler fills in.
 */
using Bentley.ProjectWise.Logging.Managed;
using System;

namespace Bentley.ProjectWise.Logging.Managed
{
    class ScopeLogger : Utils.ScopeLoggerBase
    {
        public ScopeLogger(Type callerType,
                           [System.Runtime.CompilerServices.CallerMemberName] string callerMemberName = null,
                           [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
            : base(callerType, callerMemberName, callerLineNumber)
        {
        }
        /// <summary>
        /// There is no CallerMemberName here, so the given function name is passed on in its place.
        /// </summary>
        public ScopeLogger(string functionName,
                           [System.Runtime.CompilerServices.CallerLineNumber] int callerLineNumber = 0)
            : base(functionName, callerLineNumber)
        {
        }
    }
}
