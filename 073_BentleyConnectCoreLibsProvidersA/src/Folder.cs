using Bentley.REST.Yarc.Attributes.Wsg;
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// Folder
    /// </summary>
    [WsgSchema("ProjectShare")]
    public class Folder : IProjectShareContext
    {
        /// <inheritdoc />
        public string? InstanceId { get; set; }

        /// <inheritdoc />
        public string? SchemaName { get; set; }

        /// <inheritdoc />
        public string? ClassName { get; set; }

        /// <summary>
        /// IsAutomatedPublishingFolder
        /// </summary>
        public string? IsAutomatedPublishingFolder { get; set; }
        /// <summary>
        /// Description
        /// </summary>
        public string? Description { get; set; }
        /// <summary>
        /// Deleted
        /// </summary>
        public string? Deleted { get; set; }
        /// <summary>
        /// Path
        /// </summary>
        public string? Path { get; set; }
        /// <summary>
        /// RootFolder
        /// </summary>
        public bool? RootFolder { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public string? Name { get; set; }
        /// <summary>
        /// Size
        /// </summary>
        public string? Size { get; set; }
        /// <summary>
        /// ContentType
        /// </summary>
        public string? ContentType { get; set; }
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
        /// ParentFolder
        /// </summary>
        [WsgRelationship("FolderHasContent", WsgRelationshipAttribute.Direction.Backward)]
        public Folder? ParentFolder { get; set; }

        /// <summary>
        /// Folders
        /// </summary>
        [WsgRelationship("FolderHasContent", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<Folder>? Folders { get; set; }

        /// <summary>
        /// Files
        /// </summary>
        [WsgRelationship("FolderHasContent", WsgRelationshipAttribute.Direction.Forward)]
        public IEnumerable<File>? Files { get; set; }
    }
}
