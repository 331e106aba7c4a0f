/*
 * Import wizard page that runs the import and builds a tree of what was imported. Items are
 * grouped under Block types, Link types, Documents, Statuses and Dependency maps branches, with
 * generic errors added straight under the root. OnShow clears the tree and starts the processor's
 * task only on the first visit; later visits just restore the finished state through OnDone.
 * OnData reads the processor's current object info and chooses a branch by its infoType. It
 * creates that branch on first use and adds the item, with an error child when wParam is non-zero.
 * OnStatusMsg picks a status format by the same infoType, and m_cancelInProgress keeps both from
 * touching the UI once an abort is requested.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace DmxImportExport.WizardPages.Import
{
    public class ObjectTreeImpPage : ObjectTreePage
    {
        #region Constructor
        public ObjectTreeImpPage(WizardForm wizardForm)
            : base(wizardForm)
        {
            // These are resource keys. No m_strDataCollected key is set here because this page
            // never relabels its root.
            m_taskTitleProc = "lblImportingProc";
            m_taskDetailsProc = "lblImportingDetailsProc";
            m_taskTitleDone = "lblImportingDone";
            m_taskDetailsDone = "lblImportingDetailsDone";
            m_lblNext = "lblFinish";

            InitializeComponent();

            grpObjets.Text = "lblImportedObjets";

            // The status formats are localized once here and then reused by OnStatusMsg for every
            // progress message.
            m_strFormatProcErr = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcErr");
            m_strFormatProcDoc = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcDoc");
            m_strFormatProcBlockType = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcBlockType");
            m_strFormatProcLinkType = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcLinkType");
            m_strFormatProcStatus = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcStatus");
            m_strFormatProcDependencyMap = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcDependencyMap");
            m_strFormatProcBlock = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtFormatProcBlock");
        }
        #endregion Constructor

        #region Override methods
        public override void OnShow()
        {
            //Set correct Next button text first
            m_wizardForm.btnNext.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString(m_lblNext);

            // Unlike the export page, any revisit skips re-importing and only re-applies the done
            // state. The import is never run twice from this page.
            if (m_visited)
            {
                OnDone();
                return;
            }

            m_errorCnt = 0;
            m_jobDone = false;
            m_visited = true;

            m_dataTree.Nodes.Clear();
            m_rootNode = m_dataTree.Nodes.Add(m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblImportedObjets"));
            // The branch fields are cleared because their nodes belonged to the tree just emptied.
            // OnData recreates each one under the new root the first time that kind of item
            // arrives.
            m_blockTypesNode = null;
            m_linkTypesNode = null;
            m_statusesNode = null;
            m_documentsNode = null;
            m_mapsNode = null;

            m_wizardForm.SetBannerText(m_taskTitleProc, m_taskDetailsProc);
            m_wizardForm.btnPrew.Enabled = false;
            m_wizardForm.btnNext.Enabled = false;
            m_wizardForm.btnCancel.Enabled = true;
            btnSaveToFile.Enabled = false;

            // Buttons stay in the running state set above until OnDone runs.
            m_wizardForm.Processor.RunTheTask();
        }

        /// <summary>
        /// Prew stays disabled after the import, and Cancel is turned off because there is nothing
        /// left to abort. Next, now labelled with the finish key, becomes the way out.
        /// </summary>
        public override void OnDone()
        {
            if (m_cancelInProgress)
                return;
            m_wizardForm.SetBannerText(m_taskTitleDone, m_taskDetailsDone);

            m_wizardForm.btnNext.Enabled = true;
            m_wizardForm.btnCancel.Enabled = false;
            btnSaveToFile.Enabled = true;

            m_jobDone = true;

            if (m_errorCnt == 0)
            {
                lblCurrentStatus.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblDone");
            }
            else
            {
                lblCurrentStatus.Text = String.Format(m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblDoneWithErrors"), m_errorCnt);
            }
        }

        /// <summary>
        /// Next acts as Finish: it closes the wizard instead of advancing to another page.
        /// </summary>
        public override bool MoveNext()
        {
            m_wizardForm.Close();

            return true;
        }

        /// <summary>
        /// Unlike the export page, no confirmation is shown once the job is done; Cancel closes at
        /// once. While running, a "Yes" answer aborts, and false is returned so the form stays open
        /// until the abort completes.
        /// </summary>
        public override bool OnCancelClick()
        {
            // if we are done just close the form
            if (m_jobDone)
                return true;

            DialogResult confirmation = MessageBox.Show(m_wizardForm.LocalizedResourceManager.GetLocalizedString("msgAbortQuestion"),
                m_wizardForm.WizardTitle, MessageBoxButtons.YesNo);
            if (DialogResult.No == confirmation)
            {
                return false;
            }

            // else if we are still working
            m_wizardForm.Processor.Abort();
            // Setting this flag makes OnData, OnStatusMsg and OnDone return early from now on.
            // That leaves the "canceling" status text in place.
            m_cancelInProgress = true;
            m_wizardForm.btnCancel.Enabled = false;
            lblCurrentStatus.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblCancelingOperation");

            return false;
        }

        public override void OnStatusMsg()
        {
            if (m_cancelInProgress)
            {
                return;
            }
            // The fallback "{0}..." is used for any infoType not listed in the switch, so the name
            // is still shown.
            string strFormat = "{0}...";
            switch (m_wizardForm.Processor.m_currentObjInfo.infoType)
            {
                case ImpExpInfoType.GenericError:
                    strFormat = m_strFormatProcErr;
                    break;
                case ImpExpInfoType.Document:
                    strFormat = m_strFormatProcDoc;
                    break;
                case ImpExpInfoType.BlockType:
                    strFormat = m_strFormatProcBlockType;
                    break;
                case ImpExpInfoType.LinkType:
                    strFormat = m_strFormatProcLinkType;
                    break;
                case ImpExpInfoType.Status:
                    strFormat = m_strFormatProcStatus;
                    break;
                case ImpExpInfoType.DependencyMap:
                    strFormat = m_strFormatProcDependencyMap;
                    break;
                case ImpExpInfoType.Block:
                    strFormat = m_strFormatProcBlock;
                    break;
            }
            // The chosen format goes through WizardForm.FromMarkup before the current object's
            // name is inserted.
            lblCurrentStatus.Text = String.Format(WizardForm.FromMarkup(strFormat), m_wizardForm.Processor.m_currentObjInfo.objName);
        }

        /// <summary>
        /// wParam is treated as an error flag for the current item: non-zero adds an Error child
        /// under that item, or under the root for a generic error. lParam is not read.
        /// </summary>
        public override void OnData(System.IntPtr wParam, System.IntPtr lParam)
        {
            if (m_cancelInProgress)
            {
                return;
            }

            // The error is counted before the switch, so an infoType with no case below still
            // counts toward the total shown by OnDone.
            if (0 != (int)wParam)
            {
                m_errorCnt++;
            }

            m_dataTree.BeginUpdate();

            string strDocuments = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDocuments");
            string strBlocks = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtBlocks");
            string strLinks = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtLinks");
            string strError = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtError");
            string strBlockTypes = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtBlockTypes");
            string strStatuses = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtStatuses");
            string strLinkTypes = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtLinkTypes");
            string strMaps = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDependencyMaps");

            ImpExpInfo currentInfo = m_wizardForm.Processor.m_currentObjInfo;
            switch (currentInfo.infoType)
            {
                // Generic errors have no owning item, so they go straight under the root,
                // unsorted, in arrival order.
                case ImpExpInfoType.GenericError:
                    {
                        TreeNode errNode = new TreeNode(strError);
                        errNode.Nodes.Add(m_wizardForm.Processor.GetLastErrorMsg());
                        m_rootNode.Nodes.Add(errNode);
                    }
                    break;
                case ImpExpInfoType.BlockType:
                    {
                        // Each branch node is created on demand, so a branch appears only when at
                        // least one item of its kind arrives.
                        if (null == m_blockTypesNode) m_blockTypesNode = m_rootNode.Nodes.Add(strBlockTypes);
                        AddTreeNode(currentInfo, m_blockTypesNode, wParam);
                        m_blockTypesNode.Expand();
                    }
                    break;
                case ImpExpInfoType.LinkType:
                    {
                        if (null == m_linkTypesNode) m_linkTypesNode = m_rootNode.Nodes.Add(strLinkTypes);
                        AddTreeNode(currentInfo, m_linkTypesNode, wParam);
                        m_linkTypesNode.Expand();
                    }
                    break;
                case ImpExpInfoType.Document:
                    {
                        // The first label uses the incoming item's document count, but the next
                        // line at once replaces it with the branch's child count. Example: after
                        // the first document the label shows 1.
                        if (null == m_documentsNode) m_documentsNode = m_rootNode.Nodes.Add(String.Format(strDocuments, currentInfo.documents.Count));
                        AddTreeNode(currentInfo, m_documentsNode, wParam);
                        m_documentsNode.Text = String.Format(strDocuments, m_documentsNode.Nodes.Count);
                        m_documentsNode.Expand();
                    }
                    break;
                case ImpExpInfoType.Status:
                    {
                        if (null == m_statusesNode) m_statusesNode = m_rootNode.Nodes.Add(strStatuses);
                        AddTreeNode(currentInfo, m_statusesNode, wParam);
                        m_statusesNode.Expand();
                    }
                    break;
                case ImpExpInfoType.DependencyMap:
                    {
                        // The maps label starts at 0 and is recounted from its children on every
                        // map.
                        if (null == m_mapsNode) m_mapsNode = m_rootNode.Nodes.Add(String.Format(strMaps, 0));
                        // AddTreeNode returns null only for a null parent, and the branch was just
                        // ensured above, so mapNode is usable here.
                        TreeNode mapNode = AddTreeNode(currentInfo, m_mapsNode, wParam);
                        m_mapsNode.Text = String.Format(strMaps, m_mapsNode.Nodes.Count);
                        m_mapsNode.Expand();

                        //... append documents to map if there are such
                        if (0 < currentInfo.documents.Count)
                        {
                            // The map's documents are listed by path, sorted, with no check
                            // against the global Documents branch. The group is collapsed so the
                            // block and link counts below stay visible.
                            TreeNode tempNode = mapNode.Nodes.Add(String.Format(strDocuments, currentInfo.documents.Count));
                            foreach (string docPath in currentInfo.documents.Values)
                            {
                                InsertSortedNode(tempNode, docPath);
                            }
                            tempNode.Collapse();
                        }

                        //... summary for maps
                        mapNode.Nodes.Add(String.Format(strBlocks, currentInfo.blockCount));
                        // The block and link summary is added for every map, including one flagged
                        // with an error.
                        mapNode.Nodes.Add(String.Format(strLinks, currentInfo.linkCount));
                        mapNode.Expand();
                    }
                    break;
            } // end of switch 

            // The root is expanded after every item, so new branches are visible as they appear.
            m_rootNode.Expand();
            m_dataTree.EndUpdate();
        }

        #endregion Override methods

        #region Private methods
        /// <summary>
        /// Finds a direct child of the first top-level node by its Name key; Find with false does
        /// not search deeper. If none exists, it adds one and sets Name so later calls find the
        /// same node instead of adding a duplicate.
        /// </summary>
        private TreeNode GetTreeParentNode(string name)
        {
            TreeNode node = null;
            TreeNode[] foundNodes = m_dataTree.Nodes[0].Nodes.Find(name, false);
            if (null != foundNodes && 0 < foundNodes.Length)
            {
                node = foundNodes[0];
            }
            else
            {
                node = m_dataTree.Nodes[0].Nodes.Add(name);
                node.Name = name;
            }
            
            return node;
        }

        /// <summary>
        /// Non-zero wParam adds a localized Error child under the item, with the processor's last
        /// error message beneath it.
        /// </summary>
        private void AppendTreeNodeErrorIfExists(TreeNode node, System.IntPtr wParam)
        {
            if (0 != (int)wParam)
            {
                TreeNode errorNode = node.Nodes.Add(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtError"));
                errorNode.Nodes.Add(m_wizardForm.Processor.GetLastErrorMsg());
            }
        }

        /// <summary>
        /// Inserts the item by objName through the base class's sorted insert, then attaches any
        /// error. Returns null without changing the tree when parentNode is null.
        /// </summary>
        private TreeNode AddTreeNode(ImpExpInfo mapInfo, TreeNode parentNode, System.IntPtr wParam)
        {
            if (null == parentNode)
                return null;

            TreeNode newNode = InsertSortedNode(parentNode, mapInfo.objName);
            AppendTreeNodeErrorIfExists(newNode, wParam);

            return newNode;
        }

        #endregion Private methods

        #region Protected methods
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion Protected methods

        #region Private variables
        /// <summary>
        /// These start empty and are filled from localized resources in the constructor.
        /// </summary>
        private string m_strFormatProcErr = "";
        private string m_strFormatProcDoc = "";
        private string m_strFormatProcBlockType = "";
        private string m_strFormatProcLinkType = "";
        private string m_strFormatProcStatus = "";
        private string m_strFormatProcDependencyMap = "";
        private string m_strFormatProcBlock = "";
        private TreeNode m_rootNode;
        private TreeNode m_blockTypesNode;
        private TreeNode m_linkTypesNode;
        private TreeNode m_statusesNode;
        private TreeNode m_documentsNode;
        private TreeNode m_mapsNode;
        private System.ComponentModel.IContainer components;
        #endregion Private variables

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
        }

        #endregion Windows Form Designer generated code
    }
}
