/*
 * Builds a forbidden-class exception that carries a numeric error code in its Data collection.
 * Each constructor ends by calling Add, which overwrites the code ForbiddenException stored.
 * GetCustomErrorCode therefore returns either the general AdditionalReviewerExceptionBase
 * (1002003000) or the enum's own value, such as 1002003001 for InvalidReviewers. The constructor
 * that takes only an enum value reads its message from a static map.
 */
using System.Collections.Generic;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception related to request for a approval for shared folder project.
    /// </summary>
    public class AdditionalReviewerException : ForbiddenException
    {
        #region Fields & Properties

        /// <summary>
        /// Holds the message for each enum value. A value with no entry, such as one cast from an
        /// unnamed number, makes the indexer throw KeyNotFoundException before the exception is
        /// created.
        /// </summary>
        private static readonly Dictionary<AdditionalReviewerErrorType, string> s_errorMap = new Dictionary<AdditionalReviewerErrorType, string>
        {
            { AdditionalReviewerErrorType.InvalidReviewers, "Not all reviewers are valid" }
        };

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public AdditionalReviewerException(string message, System.Exception innerException = null, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            // Replaces the ForbiddenExceptionBase code set by the base constructor with this
            // exception's generic code.
            this.Add(ErrorIdConstants.AdditionalReviewerExceptionBase);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public AdditionalReviewerException(AdditionalReviewerErrorType delegateError)
            : this(delegateError, s_errorMap[delegateError], null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public AdditionalReviewerException(AdditionalReviewerErrorType delegateError, string message, object additionalData = null)
            : base(message, null, additionalData)
        {
            // The enum values equal the matching ErrorIdConstants, so the cast stores the specific
            // code directly.
            this.Add((uint) delegateError);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public AdditionalReviewerException(AdditionalReviewerErrorType delegateError, string message, System.Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            this.Add((uint) delegateError);
        }

        #endregion
    }
}
