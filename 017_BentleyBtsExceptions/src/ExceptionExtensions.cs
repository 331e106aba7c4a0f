using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Class for providing various extensions to exceptions within the PWDMBaseException paradigm.
    /// </summary>
    public static class ExceptionExtensions
    {
        /// <summary>
        /// Retrieves a custom error code from an exception.
        /// </summary>
        /// <typeparam name="T">Type of exception.</typeparam>
        /// <param name="exception">Exception.</param>
        /// <returns>Custom error code, or null if not set.</returns>
        public static uint? GetCustomErrorCode<T>(this T exception)
            where T : Exception
        {
            return exception.Data.Contains(ExceptionExtensionsInt.PWDM_ERROR_CODE) ? (uint)exception.Data[ExceptionExtensionsInt.PWDM_ERROR_CODE] : (uint?)null;
        }
    }
}
