using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exceptions that are related to the service maintenance.
    /// </summary>
    public class ServiceMaintenanceReadOnlyException : ServiceMaintenanceException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceReadOnlyException()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceReadOnlyException(string message, object additionalData = null)
            : base(message, additionalData)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceMaintenanceReadOnlyException(string message, Exception innerException, object additionalData = null)
            : base(message, innerException, additionalData)
        {
        }
    }
}
