using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Internal extensions for adding custom error codes to exceptions,
    /// so that callers can communicate via custom error codes.
    /// </summary>
    internal static class ExceptionExtensionsInt
    {
        /// <summary>
        /// Key for custom error code.
        /// </summary>
        public const string PWDM_ERROR_CODE = "PWDM_ERROR_CODE";

        /// <summary>
        /// Adds a custom error code to an exception.
        /// </summary>
        /// <typeparam name="T">Type of exception.</typeparam>
        /// <param name="exception">Exception.</param>
        /// <param name="customErrorCode">Custom error code.</param>
        public static T Add<T>(this T exception, uint customErrorCode)
            where T : Exception
        {
            exception.Data[PWDM_ERROR_CODE] = customErrorCode;
            return exception;
        }
    }
}
