using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.FileAccess
{
    /// <summary>
    /// FileAccessKey
    /// </summary>
    [WsgSchema("FileAccess")]
    [WsgClassName("FileAccessKey")]
    public class FileAccessKey : IWsgRepositoryEntity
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
        public string Permissions {get; set;}

        /// <summary>
        /// RequiresConfirmation
        /// </summary>
        public bool RequiresConfirmation {get; set;}

        /// <summary>
        /// Type
        /// </summary>
        public string Type {get; set;}

        /// <summary>
        /// Url
        /// </summary>
        public string Url {get; set;}
    }
}
