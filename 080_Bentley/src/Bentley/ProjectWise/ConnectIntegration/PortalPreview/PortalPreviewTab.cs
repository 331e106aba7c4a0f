/*
 * Managed side of a native portal preview tab, laid out as a 24-byte sequential struct. Its nested
 * SelectedItem exposes the item kind, datasource handle, folder and document ids and a
 * project-root flag through ISelectedItem. PortalUrlProxy pairs an IPortalPreviewCore with one
 * SelectedItem, so the portal URL can later be fetched with no arguments.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview
{
    /// <summary>
    /// Mirroring for the native PortalPreviewTab.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClassAttribute]
    partial struct PortalPreviewTab
    {
        /// <summary>
        /// Provides access to information about selected item(datasource, folder/document id, etc.).
        /// </summary>
        public partial class SelectedItem : API.ISelectedItem
        {
            private API.ISelectedItem.Type m_type;

            private nint m_datasource;

            private int m_folderId;

            private int m_documentId;

            /// <summary>
            /// Flag indicating whether the selected item is Connect Project root.
            /// </summary>
            private bool m_isConnectedProjectRoot;

            /// <summary>
            /// Declared new, so this enum-returning GetType hides object.GetType only when called
            /// through SelectedItem or ISelectedItem; a call through an object reference still
            /// returns the System.Type.
            /// </summary>
            public new virtual API.ISelectedItem.Type GetType()
            {
                return this.m_type;
            }

            public virtual nint GetDatasource()
            {
                return this.m_datasource;
            }

            public virtual int GetFolderId()
            {
                return this.m_folderId;
            }

            public virtual int GetDocumentId()
            {
                return this.m_documentId;
            }

            public virtual bool IsInConnectedProject()
            {
                // A project root counts as connected without looking up its id; otherwise a
                // non-empty project GUID is required, so Guid.Empty means not connected.
                if (this.m_isConnectedProjectRoot)
                {
                    return true;
                }

                Guid connectedProjectId = this.GetConnectedProjectId();
                return Guid.Empty != connectedProjectId;
            }
        }


        public class PortalUrlProxy
        {
            private SelectedItem m_selectedItem;

            private API.IPortalPreviewCore m_portalPreviewCore;

            public PortalUrlProxy(API.IPortalPreviewCore portalPreviewCore, SelectedItem selectedItem)
            {
                this.m_selectedItem = selectedItem;
                this.m_portalPreviewCore = portalPreviewCore;
            }

            public Uri GetPortalUrl()
            {
                return this.m_portalPreviewCore.GetPortalUrl(this.m_selectedItem);
            }
        }
    }
}
