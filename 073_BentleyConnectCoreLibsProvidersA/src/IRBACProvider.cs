/*
 * Declares lookups of one user's permissions within the context given by contextId. Each lookup is
 * parameterized by a type that implements IPermissionRelation.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces;
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// The IRBACProvider interface.
    /// </summary>
    public interface IRBACProvider
    {
        /// <summary>
        /// Returns a flat permission list; TRBACContext must also be a repository entity.
        /// </summary>
        Task<IEnumerable<Permission>> GetUserPermissions<TRBACContext>(string contextId, string userId)
            where TRBACContext : class, IWsgRepositoryEntity, IPermissionRelation, new();

        /// <summary>
        /// Adds the IRBACConnectedContext constraint and returns a ConnectedContextPermissions
        /// instead of a list.
        /// </summary>
        Task<ConnectedContextPermissions> GetUserPermissionsWithType<TRBACContext>(string contextId, string userId)
            where TRBACContext : class, IWsgRepositoryEntity, IPermissionRelation, IRBACConnectedContext, new();

        /// <summary>
        /// Narrows results to objects of one objectTypeId whose ids appear in objectIds.
        /// </summary>
        Task<IEnumerable<Models.RBAC.Object>> GetUserPermissionObjects<TRBACContext>(string contextId, string userId, string objectTypeId, List<string> objectIds)
            where TRBACContext : class, IRBACObject, IPermissionRelation, new();
    }
}
