using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when a requested instance cannot be found.
    /// </summary>
    public class InstanceNotFoundException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public InstanceNotFoundException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public InstanceNotFoundException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public InstanceNotFoundException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
