#region Using Directives

using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;



#endregion

namespace DmxImportExport.WizardPages.Export
{
    /// <summary>
    /// Summary description for FinalExpPage.
    /// </summary>
    public class FinalExpPage : FinalPage
    {
        private System.ComponentModel.IContainer components;

        #region Constructor(s)

        //////////////////////////////////////////////////////////////////////
        //
        public FinalExpPage(WizardForm wizardForm)
            : base(wizardForm)
        {
            m_strFormatOperation = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtExportingDoc");
            m_strFormatOperationOK = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtExportingDocOK");
            m_strFormatOperationError = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtExportingDocFailure");

            m_taskName = m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtExporting");

            m_taskTitleProc = "lblExportingProc";
            m_taskDetailsProc = "lblExportingDetailsProc";
            m_taskTitleDone = "lblExportingDone";
            m_taskDetailsDone = "lblExportingDetailsDone";

            InitializeComponent();
        }

        #endregion

        #region Override(s)

        //////////////////////////////////////////////////////////////////////
        //
        public override void OnData(IntPtr wParam, IntPtr lParam)
        {
            // If user clicked to cancel - do nothing
            if (m_cancelInProgress)
                return;

            string strStatusMsg = "";

            if (0 == wParam.ToInt32())
            {
                strStatusMsg = string.Format(m_strFormatOperationOK, m_wizardForm.Processor.m_currentObjInfo.objName);
                m_listBox.Items[m_listBox.Items.Count - 1] = strStatusMsg;
                return;
            }

            // Error Path
            // Display Info
            m_errorCnt++;

            strStatusMsg = string.Format(m_strFormatOperationError, m_wizardForm.Processor.m_currentObjInfo.objName);
            m_listBox.Items[m_listBox.Items.Count - 1] = strStatusMsg;

            string strError = m_wizardForm.Processor.GetLastErrorMsg();
            if (strError == null || strError.Length <= 0)
                return;

            string separators = "\r\n";
            string[] arrItems = strError.Split(separators.ToCharArray());

            foreach (String strMsg in arrItems)
            {
                if (null != strMsg)
                    m_listBox.Items.Add(strMsg);
            }
        }		//	public override void OnData(IntPtr wParam, IntPtr lParam)

        //////////////////////////////////////////////////////////////////////
        //
        public override void OnStatusMsg()
        {
            // If user clicked to cancel - do nothing
            if (m_cancelInProgress)
                return;

            string strStatusMsg = "";

            strStatusMsg = string.Format(m_strFormatOperation, m_wizardForm.Processor.m_currentObjInfo.objName);

            m_listBox.Items.Add(strStatusMsg);
        }

        //////////////////////////////////////////////////////////////////////
        //
        public override void OnShow()
        {
            // Check if we have already visited this page and proceeded
            // If not - run the process, as we have all info to do the job
            if (m_visited)
                return;

            // Page initialization
            m_errorCnt = 0;					// Reset error counter

            // Indicate the page was seen
            m_visited = true;
            m_jobDone = false;

            // List
            m_listBox.Items.Clear();
            m_listBox.Items.Add(m_taskName);

            // Set appropriate title
            m_wizardForm.SetBannerText(m_taskTitleProc, m_taskDetailsProc);

            //	Buttons
            m_wizardForm.btnNext.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblFinish");

            // Previous and Next
            m_wizardForm.btnPrew.Enabled = false;
            m_wizardForm.btnNext.Enabled = false;
            m_wizardForm.btnCancel.Enabled = true;

            // Go past
            m_wizardForm.Processor.RunTheTask();
        }		//	public override void OnShow()

        //////////////////////////////////////////////////////////////////////
        //
        public override void OnDone()
        {
            // Set appropriate title
            m_wizardForm.SetBannerText(m_taskTitleDone, m_taskDetailsDone);
            m_wizardForm.btnPrew.Enabled = false;
            m_wizardForm.btnNext.Enabled = true;
            m_wizardForm.btnCancel.Enabled = false;
            btnSaveToFile.Enabled = true;

            m_jobDone = true;

            if (0 == m_errorCnt)
                m_listBox.Items.Add(m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblDone"));
            else
            {
                string strErrors = string.Format(m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblDoneWithErrors"), m_errorCnt);
                m_listBox.Items.Add(strErrors);
            }
        }

        //////////////////////////////////////////////////////////////////////
        //
        public override bool MoveNext()
        {
            // When finished export - move to real exit point of export wizard
            m_wizardForm.Close();
            return true;
        }		// public override bool MoveNext()

        //////////////////////////////////////////////////////////////////////
        //
        public override bool OnCancelClick()
        {
            // Check if export is done
            if (true == m_jobDone)
                return true;

            // Otherwise, if wizad has been started, ask user if he wants to abort the operation
            DialogResult iRet = MessageBox.Show(m_wizardForm.LocalizedResourceManager.GetLocalizedString("msgAbortQuestion"),
                m_wizardForm.WizardTitle, MessageBoxButtons.YesNo);

            if (DialogResult.No == iRet)
                return false;

            // If yes
            // Abort the exporter thread
            m_wizardForm.Processor.Abort();
            m_cancelInProgress = true;

            m_wizardForm.btnCancel.Enabled = false;
            m_listBox.Items.Add(m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblCancelingOperation"));

            // Do not delete - we can take another shot at it or abort at any point
            return false;
        }

        //////////////////////////////////////////////////////////////////////
        //
        public override void OnAbort()
        {
            m_listBox.Items.Add(m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtOperationCanceledByUser"));

            m_wizardForm.btnNext.Enabled = true;
            btnSaveToFile.Enabled = true;
        }
        #endregion

        #region [Dispose, InitializeComponent]

        //////////////////////////////////////////////////////////////////////	 
        //
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
		
		//////////////////////////////////////////////////////////////////////
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
		}
		#endregion
		#endregion
	}
}
