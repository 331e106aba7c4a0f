/*
 * Declares permission writes: creating any missing ones under a gprId, or deleting one by instance
 * id.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// The IRBACServiceProvider interface.
    /// </summary>
    public interface IRBACServiceProvider
    {
        /// <summary>
        /// Because of params, callers may pass any number of permissions, including none.
        /// </summary>
        Task CreatePermissionsIfNotExists(string gprId, params Permission[] perms);
        Task DeletePermission(string permInstanceId);
    }
}
