using Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// Object
    /// </summary>
    [WsgSchema("RBAC")]
    public class Object : IRBACObject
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
        [WsgRelationship("ObjectPermission", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Permission>? Permissions { get; set; }

        /// <summary>
        /// Project
        /// </summary>
        [WsgRelationship("ObjectProject", WsgRelationshipAttribute.Direction.Forward)]
        public Project? Project { get; set; }

        /// <summary>
        /// Organization
        /// </summary>
        [WsgRelationship("ObjectOrg", WsgRelationshipAttribute.Direction.Forward)]
        public Organization? Organization { get; set; }

        /// <summary>
        /// Roles
        /// </summary>
        [WsgRelationship("ObjectRole", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Role>? Roles { get; set; }

        /// <summary>
        /// Users
        /// </summary>
        [WsgRelationship("ObjectUser", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<User>? Users { get; set; }

        /// <inheritdoc />
        public string? TypeId { get; set; }

        /// <inheritdoc />
        public string? Type { get; set; }
    }
}
