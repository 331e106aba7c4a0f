/*
 * Signals bad uploaded archive input with a numeric code stored under the PWDM_ERROR_CODE key of
 * Data. The base InvalidInputException constructor runs first, and Add then overwrites that key.
 * This leaves either WorkerRoleInvalidInputBase (1002002000) or the enum's value, such as
 * 1002002001 for InvalidZip.
 */
using Bentley.Exceptions;
using System;
using System.Collections.Generic;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception representing invalid archive.
    /// </summary>
    public class WorkerRoleInvalidInputException : InvalidInputException
    {
        #region Fields & Properties

        /// <summary>
        /// Supplies the message for the enum-based constructor. Both members have entries, and an
        /// unnamed value makes the lookup throw KeyNotFoundException.
        /// </summary>
        private static readonly Dictionary<WorkerRoleInvalidInputErrorType, string> s_errorMap = new Dictionary<WorkerRoleInvalidInputErrorType, string>
        {
            { WorkerRoleInvalidInputErrorType.InvalidZip, "Invalid archive." },
            { WorkerRoleInvalidInputErrorType.MultipleAttributeTemplates, "Archive contained more than one potential document attribute template file. Please review your package." }
        };

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public WorkerRoleInvalidInputException(string message = null, System.Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
            // Overwrites any code that the base constructor stored under the same key.
            this.Add(ErrorIdConstants.WorkerRoleInvalidInputBase);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public WorkerRoleInvalidInputException(WorkerRoleInvalidInputErrorType validationError, System.Exception innerException = null)
            : this(validationError, s_errorMap[validationError], innerException)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public WorkerRoleInvalidInputException(WorkerRoleInvalidInputErrorType validationError, string message, System.Exception innerException = null, object additionalData = null)
            : base(message, innerException, additionalData)
        {
            // MultipleAttributeTemplates stores 1002002002, since the enum values mirror
            // ErrorIdConstants.
            this.Add((uint)validationError);
        }
        #endregion
    }
}
