using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when an access is made to a deleted project.
    /// </summary>
    public class ProjectDeletedException : AccessTokenException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ProjectDeletedException(string message = "This ProjectWise Project was deleted from CONNECT. If you need to restore this project, please contact Bentley Support by filling a service request at https://apps.vendor.example/srmanager/ProjectRestore", Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
        }
    }
}
