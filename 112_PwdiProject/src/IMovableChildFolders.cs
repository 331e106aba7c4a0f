/*
 * Contract for owners that can reorder child folders, reporting success.
 */
namespace PwdiProject
{
    public interface IMovableChildFolders
    {
        bool CanMoveChlidFolders { get; }
        bool MoveChlidFolderBefore(ProjectFolder child, ProjectFolder destination);
    }
}
