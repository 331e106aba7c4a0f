using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exceptions that are related to the service maintenance.
    /// </summary>
    public class ServiceMaintenanceDownException : ServiceMaintenanceException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceDownException()
            : base("Your request cannot be completed due to scheduled service maintenance work.", null, null)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceDownException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceDownException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
