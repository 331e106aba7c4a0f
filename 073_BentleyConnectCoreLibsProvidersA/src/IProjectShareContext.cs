using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// Represent the required methods to contain properties of interest, for providers interacting with projectshare API and entities.
    /// </summary>
    public interface IProjectShareContext : IWsgRepositoryEntity
    {
        string Description { get; set; }
        string Path { get; set; }
        string Name { get; set; }
        string ContentType { get; set; }
        string ParentFolderId { get; set; }
        string Size { get; set; }
        string ModifiedBy { get; set; }
        string ModifiedTimeStamp { get; set; }
        string CreatedBy { get; set; }
        string CreatedTimeStamp { get; set; }
        string Deleted { get; set; }
        string DeletedBy { get; set; }
        string DeletedTimeStamp { get; set; }
    }
}
