using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// Role
    /// </summary>
    [WsgSchema("RBAC")]
    public class Role : IWsgRepositoryEntity
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// Name
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Description
        /// </summary>
        public string? Description { get; set; }

        /// <summary>
        /// Type
        /// </summary>
        public string? Type { get; set; }

        /// <summary>
        /// Permissions
        /// </summary>
        [WsgRelationship("RolePermission", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Permission>? Permissions { get; set; }

        /// <summary>
        /// Users
        /// </summary>
        [WsgRelationship("RoleUser", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<User>? Users { get; set; }
    }
}
