/*
 * Shows the session's documents as top-level tree nodes, each with its references as child nodes,
 * and runs context-menu commands on the selected node. setParent must be called before addCommand
 * or Refresh, since both use the session manager it stores. A top-level node's Tag holds the
 * document's info and a child node's Tag holds the reference's info; the selection handler and the
 * menu handler both rely on this split.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// The session's documents as a tree, each with the documents it references.
    /// </summary>
    [ComVisible(false)]
    public class DocumentReferencesView : UserControl, ISFMCustomViewNet
    {
        public const string ViewName = "References";

        private ISessionFileMgrNet m_sfm = null;
        private TreeView treeView;
        private ContextMenuStrip contextMenu;

        public DocumentReferencesView()
        {
            treeView = new TreeView();
            contextMenu = new ContextMenuStrip();
            treeView.Dock = DockStyle.Fill;
            treeView.HideSelection = false;
            treeView.ContextMenuStrip = contextMenu;
            treeView.AfterSelect += new TreeViewEventHandler(treeView_AfterSelect);
            contextMenu.ItemClicked += new ToolStripItemClickedEventHandler(contextMenu_ItemClicked);
            Controls.Add(treeView);
        }

        public void addCommand(ISFMCommand cmd)
        {
            // Only commands that declare the ContextMenu action get a menu item; any other command
            // is ignored.
            if ((cmd.getHandledActions() & HandledActions.ContextMenu) != HandledActions.ContextMenu)
                return;

            ToolStripItem item = new ToolStripMenuItem();
            item.Text = cmd.getCmdDisplayName();
            // The click handler reads the command back from this Tag.
            item.Tag = cmd;
            item.Image = m_sfm.getCommandIcon((StdCommandsIds)cmd.getCmdID());
            contextMenu.Items.Add(item);
        }

        public string getName()
        {
            return ViewName;
        }

        public string getDisplayName()
        {
            return LocalizedStrings.DocumentReferences;
        }

        public Control getControl()
        {
            return this;
        }

        public void setParent(ISessionFileMgrNet sfmv)
        {
            m_sfm = sfmv;
        }

        public Image getIcon()
        {
            return PWImages.getImageList().Images["DOC_ITEM"];
        }

        public void selectDocument(Guid documentID)
        {
            // Only top-level document nodes are searched; with no match the selection stays as it
            // was.
            foreach (TreeNode node in treeView.Nodes)
                if (((ISFMDocInfo)node.Tag).DocumentGuid == documentID)
                    treeView.SelectedNode = node;
        }

        public bool supportsPreview()
        {
            return true;
        }

        public bool IsFiltersSupported()
        {
            return false;
        }

        public void setFilter(string sFilter)
        {
        }

        public new void Refresh()
        {
            // Redrawing is suspended while all nodes are rebuilt, and the previous selection is
            // lost with them.
            treeView.BeginUpdate();
            treeView.Nodes.Clear();
            foreach (ISFMDocInfo doc in m_sfm.getDocumentsFiles())
            {
                TreeNode node = treeView.Nodes.Add(doc.DocumentName);
                node.Tag = doc;
                foreach (ISFMRefInfo reference in m_sfm.getDocumentReferences(doc.DocumentGuid))
                    node.Nodes.Add(reference.ReferenceName).Tag = reference;
            }
            treeView.EndUpdate();
            base.Refresh();
        }

        private void treeView_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // For a reference node the cast yields null, so the manager is told that no document
            // is selected.
            m_sfm.documentSelectedInView(e.Node.Tag as ISFMDocInfo);
        }

        private void contextMenu_ItemClicked(object sender, ToolStripItemClickedEventArgs e)
        {
            contextMenu.Hide();
            TreeNode node = treeView.SelectedNode;
            ISFMCommand cmd = (ISFMCommand)e.ClickedItem.Tag;
            if (node == null)
                return;

            // On a reference node, only a reference command runs, getting the parent document's
            // GUID together with the reference GUID and element ID; any other command does nothing
            // there. On a document node, the command runs on that document alone.
            ISFMRefInfo reference = node.Tag as ISFMRefInfo;
            if (reference != null && cmd is ISFMReferenceCommand)
                m_sfm.ExecuteCommand(cmd, ((ISFMDocInfo)node.Parent.Tag).DocumentGuid, reference.ReferenceGuid, reference.ReferenceElementId, CmdExecutionType.CmdSingle);
            else if (reference == null)
                m_sfm.ExecuteCommand(cmd, ((ISFMDocInfo)node.Tag).DocumentGuid, CmdExecutionType.CmdSingle);
        }
    }
}
