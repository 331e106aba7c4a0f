/*
 * Lets an entity expose the RBAC permissions attached to it.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IPermissionRelation
    {
        IEnumerable<Permission> Permissions { get; set; }
    }
}
