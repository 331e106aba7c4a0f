using Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// Asset
    /// </summary>
    [WsgSchema("RBAC")]
    public class Asset : IWsgRepositoryEntity, IPermissionRelation, IRBACConnectedContext
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// Permissions
        /// </summary>
        [WsgRelationship("AssetPermission", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Permission>? Permissions { get; set; }

        /// <summary>
        /// Users
        /// </summary>
        [WsgRelationship("AssetUser", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<User>? Users { get; set; }

        /// <summary>
        /// Roles
        /// </summary>
        [WsgRelationship("AssetRole", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Role>? Roles { get; set; }

        /// <summary>
        /// Type
        /// </summary>
        public string? Type { get; set; }
    }
}
