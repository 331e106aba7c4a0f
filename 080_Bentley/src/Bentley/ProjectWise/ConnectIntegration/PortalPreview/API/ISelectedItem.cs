/*
 * Describes one selected item: its kind from the nested Type enum, its datasource handle, folder
 * and document ids, and its Connect project id and membership.
 */
using System;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview.API
{
    /// <summary>
    /// Information about the selected item.
    /// </summary>
    public interface ISelectedItem
    {
        Type GetType();

        nint GetDatasource();

        int GetFolderId();

        int GetDocumentId();

        Guid GetConnectedProjectId();

        bool IsInConnectedProject();

        public enum Type : int
        {
            Unknown = 0,
            FolderRoot = 1,
            RichProject = 2,
            Folder = 3,
            Document = 4,
        }
    }
}
