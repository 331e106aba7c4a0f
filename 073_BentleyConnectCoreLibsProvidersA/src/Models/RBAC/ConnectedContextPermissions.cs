using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// ConnectedContextPermissions
    /// </summary>
    public class ConnectedContextPermissions
    {
        /// <summary>
        /// Type
        /// </summary>
        public ConnectedContextType Type { get; set; }
        /// <summary>
        /// Permissions
        /// </summary>
        public IEnumerable<Permission> Permissions { get; set; } = new List<Permission>();
    }
}
