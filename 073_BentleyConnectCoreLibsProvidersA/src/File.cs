using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Attributes;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// File
    /// </summary>
    [WsgSchema("ProjectShare")]
    public class File : IProjectShareContext
    {
        /// <inheritdoc />
        public string? InstanceId { get; set; }

        /// <inheritdoc />
        public string? SchemaName { get; set; }

        /// <inheritdoc />
        public string? ClassName { get; set; }

        /// <summary>
        /// FileExists
        /// </summary>
        public bool? FileExists { get; set; }
        /// <summary>
        /// Locked
        /// </summary>
        public bool? Locked { get; set; }
        /// <summary>
        /// ContainerName
        /// </summary>
        public string? ContainerName { get; set; }
        /// <summary>
        /// DownloadAccess
        /// </summary>
        public string? DownloadAccess { get; set; }
        /// <summary>
        /// Description
        /// </summary>
        public string? Description { get; set; }
        /// <summary>
        /// Deleted
        /// </summary>
        public string? Deleted { get; set; }
        /// <summary>
        /// Checksum
        /// </summary>
        public string? Checksum { get; set; }
        /// <summary>
        /// Path
        /// </summary>
        public string? Path { get; set; }
        /// <summary>
        /// AccessUrl
        /// </summary>
        public string? AccessUrl { get; set; }
        /// <summary>
        /// DeltaAccessUrl
        /// </summary>
        public string? DeltaAccessUrl { get; set; }
        /// <summary>
        /// RootFile
        /// </summary>
        public string? RootFile { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public string? Name { get; set; }
        /// <summary>
        /// Alias
        /// </summary>
        public string? Alias { get; set; }
        /// <summary>
        /// ContentType
        /// </summary>
        public string? ContentType { get; set; }
        /// <summary>
        /// Size
        /// </summary>
        public string? Size { get; set; }
        /// <summary>
        /// ModifiedBy
        /// </summary>
        public string? ModifiedBy { get; set; }
        /// <summary>
        /// ModifiedTimeStamp
        /// </summary>
        public string? ModifiedTimeStamp { get; set; }
        /// <summary>
        /// CreatedBy
        /// </summary>
        public string? CreatedBy { get; set; }
        /// <summary>
        /// CreatedTimeStamp
        /// </summary>
        public string? CreatedTimeStamp { get; set; }
        /// <summary>
        /// DeletedBy
        /// </summary>
        public string? DeletedBy { get; set; }
        /// <summary>
        /// DeletedTimeStamp
        /// </summary>
        public string? DeletedTimeStamp { get; set; }

        /// <summary>
        /// ParentFolderId
        /// </summary>
        public string? ParentFolderId { get; set; }

        /// <summary>
        /// Folder
        /// </summary>
        [WsgRelationship("FolderHasContent", WsgRelationshipAttribute.Direction.Backward)]
        public Folder? Folder { get; set; }
    }
}
