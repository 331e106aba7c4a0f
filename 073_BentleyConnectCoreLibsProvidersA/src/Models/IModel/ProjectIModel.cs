using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.IModel
{
    /// <summary>
    /// Project scoped iModel
    /// </summary>
    [WsgSchema("ProjectScope")]
    [WsgClassName("iModel")]
    public class ProjectIModel : IWsgRepositoryEntity
    {
        /// <inheritdoc/>
        public string? InstanceId { get; set; }
        /// <inheritdoc/>
        public string? SchemaName { get; set; }
        /// <inheritdoc/>
        public string? ClassName { get; set; }

        /// <summary>
        /// Name
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Description
        /// </summary>
        public string? Description { get; set; }

        /// <summary>
        /// UserCreated
        /// </summary>
        public string? UserCreated { get; set; }

        /// <summary>
        /// CreatedDate
        /// </summary>
        public string? CreatedDate { get; set; }

        /// <summary>
        /// Determines whether the iModel has been initialized
        /// </summary>
        public bool Initialized { get; set; }
    }
}
