using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Base exception for PWDM.
    /// </summary>
    public abstract class PWDMBaseException : Exception
    {
        /// <summary>
        /// Gets or sets the AdditionalData property. This field is optional and can be used to comunicate details about the original request.
        /// </summary>
        public object AdditionalData { get; }

        /// <summary>
        /// Constructor.
        /// </summary>
        protected PWDMBaseException()
            : base()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        protected PWDMBaseException(string message, object additionalData = null)
            : base(message)
        {
            this.AdditionalData = additionalData;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        protected PWDMBaseException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException)
        {
            this.AdditionalData = additionalData;
        }
    }
}
