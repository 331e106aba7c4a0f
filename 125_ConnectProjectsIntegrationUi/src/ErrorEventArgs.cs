/*
 * Carries an error message, optional details and an optional exception to error handlers. The
 * constructor and setters are private, so instances come only from Create and are immutable
 * afterwards.
 */
using System;

namespace ConnectProjectsIntegration.Ui
{
    internal class ErrorEventArgs : EventArgs
    {
        /// <summary>
        /// Details and exception default to null, so Create("msg") yields a message-only error.
        /// </summary>
        public static ErrorEventArgs Create(string errorMessage, string errorDetails = null, Exception exception = null)
        {
            return new ErrorEventArgs()
            {
                ErrorMessage = errorMessage,
                ErrorDetails = errorDetails,
                Exception = exception
            };
        }

        private ErrorEventArgs()
        {
        }

        public string ErrorMessage
        {
            get;
            private set;
        }

        public string ErrorDetails
        {
            get;
            private set; 
        }

        public Exception Exception
        {
            get;
            private set;
        }
    }
}
