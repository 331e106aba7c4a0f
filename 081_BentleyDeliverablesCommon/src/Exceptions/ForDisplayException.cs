using System;
using System.Runtime.Serialization;
using System.Security.Permissions;
using System.Text;

namespace Bentley.Deliverables.Common.Exceptions
{
    [Serializable]
    public class ForDisplayException : Exception, IExceptionForDisplay
    {
        /// <summary>
        /// Create exception with Message, details and inner exception.
        /// </summary>
        /// <param name="message">Exception message.</param>
        /// <param name="details">Additional details to log, not displayed in message box.</param>
        /// <param name="innerException">Inner exception.</param>
        public ForDisplayException(string message, string? details, Exception? innerException) : base(message, innerException)
        {
            Details = details;
        }

        /// <summary>
        /// Create exception with Message and inner exception.
        /// </summary>
        /// <param name="message">Exception message.</param>
        /// <param name="innerException">Inner exception.</param>
        public ForDisplayException(string message, Exception? innerException) : base(message, innerException)
        {
        }

        public string? Details { get; }

        public string Title => Message;

        #region Must Implement Methods...
        protected ForDisplayException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            this.Details = info.GetString("ExceptionDetails");
        }
        /// <summary>
        /// Create exception with Message.
        /// </summary>
        /// <param name="message">Exception message.</param>
        public ForDisplayException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Create exception.
        /// </summary>
        public ForDisplayException()
            : base()
        {
        }

        //Override the GetObjectData method to serialize custom values
        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException(nameof(info));
            }

            info.AddValue("ExceptionDetails", this.Details);
            base.GetObjectData(info, context);
        }

        public override string ToString()
        {
            return $"ForDisplayException{{Details: {Details ?? "null"}, Base: {base.ToString()}}}";
        }
        #endregion
    }
}
