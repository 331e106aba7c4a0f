/*
 * Marks a type as carrying a replaceable set of RBAC roles.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC;
using System.Collections.Generic;
namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// IRBACContext interface.
    /// </summary>
     public interface IRBACContext
    {
        IEnumerable<Role> Roles { get; set; }
    }
}
