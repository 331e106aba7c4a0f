using System;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview
{
    partial struct PortalPreviewTab
    {
        public partial class SelectedItem
        {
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
