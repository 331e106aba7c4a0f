using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// User
    /// </summary>
    [WsgSchema("RBAC")]
    public class User : IWsgRepositoryEntity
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
        [WsgRelationship("RoleUser", WsgRelationshipAttribute.Direction.Backward)]
        public IEnumerable<Role>? Roles { get; set; }
    }
}
