using Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// ConnectedContext
    /// </summary>
    [WsgSchema("RBAC")]
    [WsgClassName("Context")]
    public class ConnectedContext : IWsgRepositoryEntity, IPermissionRelation, IRBACConnectedContext
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// Type
        /// </summary>
        public string? Type { get; set; }

        /// <summary>
        /// Permissions
        /// </summary>
        [WsgRelationship("ContextPermission", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Permission>? Permissions { get; set; }

        /// <summary>
        /// Users
        /// </summary>
        [WsgRelationship("ContextUser", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<User>? Users { get; set; }

        /// <summary>
        /// Roles
        /// </summary>
        [WsgRelationship("ContextRole", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Role>? Roles { get; set; }
    }
}
