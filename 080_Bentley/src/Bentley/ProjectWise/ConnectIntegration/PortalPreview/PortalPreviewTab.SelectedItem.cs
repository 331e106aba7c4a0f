using System;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview
{
    partial struct PortalPreviewTab
    {
        public partial class SelectedItem
        {
            /// <summary>
            /// The item selected in the DMS client, as the native preview pane hands it on: its type, datasource,
            /// folder and document (0 where a folder is selected).
            /// </summary>
            public SelectedItem(API.ISelectedItem.Type type, nint datasource, int folderId, int documentId)
            {
                this.m_type = type;
                this.m_datasource = datasource;
                this.m_folderId = folderId;
                this.m_documentId = documentId;
            }

            /// <summary>
            /// The CONNECT project that the rich project of the selected item is associated with; empty where none.
            /// </summary>
            public virtual Guid GetConnectedProjectId()
            {
                return Module1.GetConnectedProjectIdOfFolder(this.m_folderId);
            }
        }
    }
}
