/*
 * Creates forbidden-class exceptions that tag an invalid entity state with a numeric code in the
 * exception's Data collection. Each constructor first runs ForbiddenException, which stores
 * ForbiddenExceptionBase, and then calls Add, which replaces that value. GetCustomErrorCode
 * therefore returns StateValidationExceptionBase (1001001000) for the plain-message constructor,
 * or the enum value for the others. The single-argument constructor looks up its message in a
 * static map and forwards to the constructor that takes an enum value and a message.
 */
using System.Collections.Generic;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when responsible entity is in invalid state. E.g. cannot Issue a package, because it is already Issued somewhere else.
    /// </summary>
    public class StateValidationException : ForbiddenException
    {
        #region Fields & Properties

        /// <summary>
        /// Has an entry for each of the 24 StateValidationError members, and these strings, not the
        /// enum doc comments, become Exception.Message. Some wording differs; for example,
        /// ClassificationNotValid reads "Selected classification does not exist in project
        /// settings". A value cast from a number with no member makes the lookup throw
        /// KeyNotFoundException before any exception of this type exists.
        /// </summary>
        private static readonly Dictionary<StateValidationError, string> s_errorMap = new Dictionary<StateValidationError, string>
        {
            { StateValidationError.InvalidRecipients, "One or more package recipients are not valid." },
            { StateValidationError.PurposeNotSet, "Transmittal purpose not set" },
            { StateValidationError.NoRecipientsSet, "Package has no recipients" },
            { StateValidationError.NoRFIQuestionSet, "RFI should contain at least one question" },
            { StateValidationError.MoreThanOneQuestion, "RFI should contain no more then one question (for now)" },
            { StateValidationError.QuestionsWithoutText, "All questions have to have text" },
            { StateValidationError.InvalidPackageRespondingFlags, "Invalid values of flags, 'IsResponseRequired' can not differ from 'IsAcknowledgeRequired'" },
            { StateValidationError.NoRecipsRespRequired, "At least one of recipients should ResponseRequired" },
            { StateValidationError.MoreThanOneRecipRespReq, "No more then one recipient should ResponseRequired" },
            { StateValidationError.DxMDocumentsAreNotValid, "Documents are not passing distribution matrix attributes validation" },
            { StateValidationError.SchedulingDateNotValid, "Scheduling data is not valid" },
            { StateValidationError.NewVersionRecipsOnInvites, "New version package can not contain recipients on invites" },
            { StateValidationError.HasEmptyRequiredAttribute, "One or more required document attribute values were not filled" },
            { StateValidationError.ClassificationNotSet, "Classification is required in order to issue the package" },
            { StateValidationError.ClassificationNotValid, "Selected classification does not exist in project settings" },
            { StateValidationError.ProjectParticipantNotActive, "Project participant is not active" },
            { StateValidationError.ReviewAlreadyAccepted, "Review already accepted" },
            { StateValidationError.ReviewAlreadyRejected, "Review already rejected" },
            { StateValidationError.MissingResponseText, "Missing response text" },
            { StateValidationError.PackageNotIssued, "Package is not issued" },
            { StateValidationError.PackageIsRecalled, "Package is recalled" },
            { StateValidationError.PackageIsRejected, "Package is rejected" },
            { StateValidationError.PackageNotAcknowledged, "Package was not acknowledged" },
            { StateValidationError.AcknowledgmentNotRequired, "Recipient is not required to acknowledge" }
        };

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public StateValidationException(string message, System.Exception innerException = null, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            // Replaces the ForbiddenExceptionBase code with the generic state-validation code.
            this.Add(ErrorIdConstants.StateValidationExceptionBase);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public StateValidationException(StateValidationError validationError)
            : this(validationError, s_errorMap[validationError], null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public StateValidationException(StateValidationError validationError, string message, object additionalData = null)
            : base(message, null, additionalData)
        {
            // Enum values equal the matching ErrorIdConstants, so PurposeNotSet stores 1001001002,
            // inside the 1001001000 to 1001001999 range reserved for this exception.
            this.Add((uint) validationError);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public StateValidationException(StateValidationError validationError, string message, System.Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            // Handles the code the same way as the constructor above, and also keeps the inner
            // exception as the cause.
            this.Add((uint) validationError);
        }

        #endregion
    }
}
