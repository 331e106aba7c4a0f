using System.Collections.Generic;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when there is a problem with delegating access. E.g trying to delegate, but not admin, package across projects, delegating to someone with access, delegating simply not allowed.
    /// </summary>
    public class DelegateAccessException : ForbiddenException
    {
        #region Fields & Properties

        private static readonly Dictionary<DelegateErrorType, string> s_errorMap = new Dictionary<DelegateErrorType, string>
        {
            { DelegateErrorType.NotInSameProject, "Package cannot be delegated. You are not a member of the same project as the main RFI package recipient." },
            { DelegateErrorType.NotAdmin, "Only project administrators can delegate tasks that are not assigned to them. Recipients can only delegate their own tasks." },
            { DelegateErrorType.NoAction, "Cannot delegate. No pending actions remain." }
        };

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public DelegateAccessException(string message, System.Exception innerException = null, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            this.Add(ErrorIdConstants.DelegateAccessExceptionBase);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public DelegateAccessException(DelegateErrorType delegateError)
            : this(delegateError, s_errorMap[delegateError], null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public DelegateAccessException(DelegateErrorType delegateError, string message, object additionalData = null)
            : base(message, null, additionalData)
        {
            this.Add((uint) delegateError);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public DelegateAccessException(DelegateErrorType delegateError, string message, System.Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            this.Add((uint) delegateError);
        }

        #endregion
    }
}
