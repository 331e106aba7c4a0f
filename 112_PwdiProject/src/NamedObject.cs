/*
 * Small contracts for items that sit in a project folder, point to a linked path, or belong to an
 * asset.
 */
using System.CodeDom;
using System.Collections.Generic;

namespace PwdiProject
{
    public interface IWithParentFolder
    {
        ProjectFolder ParentFolder { get; set; }
        List<ProjectFolder> PresentationPath { get; }
    }

    public interface ILinkedItem
    {
        string LinkedPath { get; }
        bool IsPwMapped { get; }
        bool IsProjectShareMapped { get; }
    }

    public interface IAssetItem
    {
        Asset ParentAsset { get; set; }
    }
}
