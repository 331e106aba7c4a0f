/*
 * Export wizard page that shows, as a tree, the data being collected for export: a root node with
 * a Documents branch and a Dependency maps branch. OnShow resets the tree and the shared counters,
 * then starts the processor's preparation run. OnStatusMsg, OnData and OnDone each read the
 * processor's current object info and update the tree, the status label and the wizard buttons.
 * Each document id goes into the Documents branch once, tracked through m_documentsHash, while
 * every map node still lists all of its own documents. m_cancelInProgress, m_jobDone and
 * m_errorCnt decide how Cancel and Next behave.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace DmxImportExport.WizardPages.Export
{
    public class ObjectTreeExpPage : ObjectTreePage
    {
        #region Constructor
        /// <summary>
        /// The strings assigned here are resource keys, not display text. OnShow and OnDone later
        /// pass them to SetBannerText or GetLocalizedString.
        /// </summary>
        public ObjectTreeExpPage(WizardForm wizardForm)
            : base(wizardForm)
        {
            m_taskTitleProc = "lblCollectTheExportDataProc";
            m_taskDetailsProc = "lblCollectDetailsProc";
            m_taskTitleDone = "lblCollectTheExportDataDone";
            m_taskDetailsDone = "lblCollectDetailsDone";
            m_strDataCollected = "txtDataCollectedExp";
            m_lblNext = "lblExport";

            InitializeComponent();

            // OnShow replaces this dictionary on every fresh run. Creating it here keeps it
            // non-null before the first run.
            m_documentsHash = new Dictionary<string, string>();
            grpObjets.Text = "lblObjects_for_export";
        }
        #endregion Constructor

        #region Override methods
        public override void OnShow()
        {
            //Set correct Next button text first
            m_wizardForm.btnNext.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString(m_lblNext);

            // A revisit reuses the collected tree only when both export options on the processor
            // are unchanged since the last run. Example: the user collects, goes back, clears
            // ExportDocuments and returns; the comparison fails, so collection runs again.
            if (m_visited &&
                m_appendMapList == ((ExportProcessor)m_wizardForm.Processor).AppendMapList &&
                m_exportDocuments == ((ExportProcessor)m_wizardForm.Processor).ExportDocuments)
            {
                OnDone();
                return;
            }

            // Reset before the run so the error count and the done flag describe only this
            // collection.
            m_errorCnt = 0;
            m_jobDone = false;
            m_visited = true;

            m_dataTree.Nodes.Clear();
            m_rootNode = m_dataTree.Nodes.Add(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDataCollecting"));
            // The count placeholders start at 0. OnData rewrites them from the actual child
            // counts.
            m_documentsNode = m_rootNode.Nodes.Add(String.Format(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDocuments"), 0));
            m_mapsNode = m_rootNode.Nodes.Add(String.Format(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDependencyMaps"), 0));

            m_dataTree.ExpandAll();
            m_documentsHash = new Dictionary<string, string>();
            // These snapshots are what the check at the top of OnShow compares against on the next
            // visit.
            m_appendMapList = ((ExportProcessor)m_wizardForm.Processor).AppendMapList;
            m_exportDocuments = ((ExportProcessor)m_wizardForm.Processor).ExportDocuments;

            m_wizardForm.SetBannerText(m_taskTitleProc, m_taskDetailsProc);
            // While collection runs, only Cancel stays active. OnDone turns Prew, Next and Save
            // back on.
            m_wizardForm.btnPrew.Enabled = false;
            m_wizardForm.btnNext.Enabled = false;
            m_wizardForm.btnCancel.Enabled = true;
            btnSaveToFile.Enabled = false;

            // The page stays in its running state, with Next disabled, until OnDone runs.
            m_wizardForm.Processor.RunPrepareData();
        }

        /// <summary>
        /// A zero wParam means the current map was collected; it gets a documents group plus block
        /// and link counts. Any other value adds an Error node holding the processor's last error
        /// message and increments m_errorCnt. lParam is not read.
        /// </summary>
        public override void OnData(System.IntPtr wParam, System.IntPtr lParam)
        {
            // Once an abort is requested, late results are ignored so the tree stays as it was.
            if (m_cancelInProgress)
            {
                return;
            }

            // BeginUpdate is paired with EndUpdate at the end of the method. The only early return
            // is above this line.
            m_dataTree.BeginUpdate();

            ImpExpInfo currentInfo = ((ExportProcessor)m_wizardForm.Processor).m_currentObjInfo;

            string strDocuments = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDocuments");
            string strBlocks = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtBlocks");
            string strLinks = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtLinks");
            string strError = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtError");

            // The map's node comes from the base class's InsertSortedNode and parents either its
            // details or its error entry.
            TreeNode parentMapNode = InsertSortedNode(m_mapsNode, currentInfo.objName);

            if (0 == (int)wParam)
            {               
                if (0 < currentInfo.documents.Count)
                {
                    // This per-map group is labelled with that map's own document count, not the
                    // global one.
                    TreeNode tempNode = parentMapNode.Nodes.Add(String.Format(strDocuments, currentInfo.documents.Count));
                    string docPath;
                    foreach (string docId in currentInfo.documents.Keys)
                    {
                        docPath = (string)currentInfo.documents[docId];
                        // A document id seen in an earlier map is added to the global branch only
                        // once. The stored value is null; only the key is checked. Example: maps A
                        // and B both reference document 7; the Documents branch gets one entry for
                        // it, while A and B each list it.
                        if (!m_documentsHash.ContainsKey(docId))
                        {
                            m_documentsHash[docId] = null;                            
                            InsertSortedNode(m_documentsNode, docPath);
                            m_documentsNode.Expand();
                            // The label is recounted from the branch's children, so it equals the
                            // number of distinct documents added so far.
                            m_documentsNode.Text = String.Format(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDocuments"), m_documentsNode.Nodes.Count);
                        }
                        InsertSortedNode(tempNode, docPath);                        
                    }                    
                }

                parentMapNode.Nodes.Add(String.Format(strBlocks, currentInfo.blockCount));
                parentMapNode.Nodes.Add(String.Format(strLinks, currentInfo.linkCount));
            }
            else
            {
                m_errorCnt++;
                TreeNode errorNode = parentMapNode.Nodes.Add(strError);
                errorNode.Nodes.Add(m_wizardForm.Processor.GetLastErrorMsg());
            }

            // The maps label is recounted from the children after every map.
            m_mapsNode.Text = String.Format(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtDependencyMaps"), m_mapsNode.Nodes.Count);
            m_mapsNode.Expand();
            parentMapNode.Expand();
            m_dataTree.EndUpdate();
        }

        public override void OnStatusMsg()
        {
            if (m_cancelInProgress)
            {
                return;
            }

            // m_strFormatProcessing comes from the base page; the current object's name fills its
            // placeholder.
            lblCurrentStatus.Text = String.Format(m_strFormatProcessing, m_wizardForm.Processor.m_currentObjInfo.objName);
        }

        public override void OnDone()
        {
            // After a cancel request, the page is not marked finished and the buttons are not
            // re-enabled.
            if (m_cancelInProgress)
                return;
            m_wizardForm.SetBannerText(m_taskTitleDone, m_taskDetailsDone);

            // The root label switches from the "collecting" text to the collected text.
            m_rootNode.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString(m_strDataCollected);

            m_wizardForm.btnPrew.Enabled = true;
            m_wizardForm.btnNext.Enabled = true;
            btnSaveToFile.Enabled = true;

            // m_jobDone lets a later Cancel close the form without aborting anything.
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
        /// Returns true when the wizard may close and false to keep it open. A "No" answer keeps
        /// everything running as before.
        /// </summary>
        public override bool OnCancelClick()
        {
            DialogResult confirmation = MessageBox.Show(m_wizardForm.LocalizedResourceManager.GetLocalizedString("msgAbortQuestion"),
                m_wizardForm.WizardTitle, MessageBoxButtons.YesNo);

            if (DialogResult.No == confirmation)
                return false;

            // if we are done just close the form
            if (m_jobDone)
                return true;

            //else if we are still working
            m_wizardForm.Processor.Abort();
            // The flag is set right after Abort so OnData, OnStatusMsg and OnDone ignore anything
            // that still arrives. Cancel is disabled so the abort cannot be requested twice.
            m_cancelInProgress = true;

            m_wizardForm.btnCancel.Enabled = false;
            lblCurrentStatus.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblCancelingOperation");

            return false;
        }

        /// <summary>
        /// Errors do not block moving on; they only add a yes/no confirmation. With zero errors,
        /// Next proceeds without asking.
        /// </summary>
        public override bool MoveNext()
        {
            if (m_errorCnt == 0)
                return true;

            DialogResult confirmation = MessageBox.Show(m_wizardForm.LocalizedResourceManager.GetLocalizedString("msgErrorsInCollectedData"),
               m_wizardForm.WizardTitle, MessageBoxButtons.YesNo);

            if (DialogResult.No == confirmation)
                return false;

            return true;
        }

        #endregion Override methods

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
        private TreeNode m_rootNode;
        private TreeNode m_documentsNode;
        private TreeNode m_mapsNode;
        /// <summary>
        /// Used only as a set of document ids already shown in the global Documents branch.
        /// </summary>
        private Dictionary<string, string> m_documentsHash;
        /// <summary>
        /// Defaults of true; OnShow overwrites both from the processor before they are first
        /// compared.
        /// </summary>
        protected bool m_appendMapList = true;
        protected bool m_exportDocuments = true;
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
