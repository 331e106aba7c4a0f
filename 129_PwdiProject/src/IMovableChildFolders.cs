/*
 * Reports whether child folders can be reordered, and moves one child before a destination folder,
 * returning a bool.
 */
using System;

namespace PwdiProject
{
    public interface IMovableChildFolders
    {
        Boolean CanMoveChlidFolders { get; }
        bool MoveChlidFolderBefore(ProjectFolder child, ProjectFolder destination);
    }
}
