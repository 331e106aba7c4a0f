using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces
{
    /// <summary>
    /// An RBAC object: a WSG entity with the id and the name of its object type.
    /// </summary>
    public interface IRBACObject : IWsgRepositoryEntity
    {
        /// <summary>
        /// Gets or sets the id of the object type.
        /// </summary>
        string TypeId { get; set; }

        /// <summary>
        /// Gets or sets the object type.
        /// </summary>
        string Type { get; set; }
    }
}
