using Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// Organization
    /// </summary>
    [WsgSchema("RBAC")]
    [WsgClassName("Org")]
    public class Organization : IWsgRepositoryEntity, IPermissionRelation
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// Roles
        /// </summary>
        [WsgRelationship("OrgRole", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Role>? Roles { get; set; }

        /// <summary>
        /// Permissions
        /// </summary>
        [WsgRelationship("OrgPermission", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Permission>? Permissions { get; set; }

        /// <summary>
        /// Users
        /// </summary>
        [WsgRelationship("OrgUser", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<User>? Users { get; set; }
    }
}
