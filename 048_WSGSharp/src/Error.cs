using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text;

namespace WSGSharp
{
    /// <summary>
    /// Server error details as returned by WSG service.
    /// </summary>
    public class Error : Exception
    {
        /// <summary>
        /// Error id returned by the server.
        /// </summary>
        public string ErrorId => WSGServerError?.ErrorId;

        /// <summary>
        /// Error description returned by the server.
        /// </summary>
        public string ErrorDescription => WSGServerError?.ErrorDescription;

        /// <summary>
        /// Server error details.
        /// </summary>
        public WSGServerError WSGServerError { get; }

        /// <summary>
        /// Creates a new Error instance.
        /// </summary>
        /// <param name="message">The human readable plain text that represents the reason of the error.</param>
        public Error(string message) : base(message)
        {
        }

        /// <summary>
        /// Constructs error message from error models
        /// </summary>
        /// <param name="serverError"></param>
        public Error(WSGServerError serverError) : base(serverError.ErrorMessage)
        {
            WSGServerError = serverError;
        }

        private StringBuilder FormatErrorString(string title, StringBuilder errorBuilder = null)
        {
            errorBuilder = errorBuilder ?? new StringBuilder();

            errorBuilder.AppendLine(title + ":" + Message + " - " + ErrorDescription);

            if (WSGServerError?.AdditionalData?.Any() == true)
            {
                errorBuilder.AppendLine("AdditionalData:" + JsonConvert.SerializeObject(WSGServerError.AdditionalData));
            }

            if (StackTrace != null)
            {
                errorBuilder.AppendLine(StackTrace);
            }

            if (InnerException != null)
            {
                if (InnerException is Error error)
                {
                    error.FormatErrorString("Inner WSGError", errorBuilder);
                }
                else
                {
                    errorBuilder.AppendLine(InnerException.ToString());
                }
            }
            return errorBuilder;
        }

        /// <inheritdoc/>
        public override string ToString()
        {
            return FormatErrorString("WSGError").ToString();
        }
    }
}
