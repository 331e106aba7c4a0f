using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exceptions that are related to the service maintenance.
    /// </summary>
    public class ServiceMaintenanceException : PWDMBaseException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceException()
            : base("Your request is temporarily unavailable due to service maintenance.", null, null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
