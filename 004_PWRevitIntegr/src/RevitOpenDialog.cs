/*
 * Modal Windows Forms dialog that shows a storage document's path and collects open options:
 * audit, detach from central, create a new local copy and which worksets to open. The Load handler
 * closes the form at once when there is no document, or when the document (or, for a local copy,
 * its central file) is already open in the application. Otherwise ValidateGroupBoxState enables
 * the worksharing controls from the document's state. Check box handlers keep detach and
 * create-local exclusive and ask for confirmation, radio handlers record the workset choice, and
 * button handlers set the error status that callers read after the form closes.
 */
using System;
using System.Data;
using System.Threading;
using System.Globalization;
using System.IO;
using System.Drawing;
using System.Windows.Forms;

using Autodesk.Revit.DB;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;

using DocumentStorage;

namespace PWRevitIntegr
{
	#region		RevitOpenDialog -------------------------------------------------------------
	public class RevitOpenDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblSelectFile;
		private System.Windows.Forms.TextBox txtFileName;
		private System.Windows.Forms.Button btnBrowse;
		private System.Windows.Forms.Button btnOpen;
		private System.Windows.Forms.Button btnCancel;

		private System.Windows.Forms.GroupBox gpbWorksharing;
		private System.Windows.Forms.CheckBox chbCreateLoc;
		private System.Windows.Forms.CheckBox chbDetach;
		private System.Windows.Forms.CheckBox chbAudit;
		private System.Windows.Forms.GroupBox gpbWorkSet;
		private System.Windows.Forms.RadioButton rbtAll;
		private System.Windows.Forms.RadioButton rbtLastViewed;
		private System.Windows.Forms.RadioButton rbtEditable;
		private System.Windows.Forms.RadioButton rbtSpecify;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		/// <summary>
		/// Represent WorkSet State Enum.
		/// </summary>
		private WorkSetState m_wsState;
		/// <summary>
		/// Used to decide which message to be shown on dialog and filter.
		/// </summary>
		private OpenDlgType m_odType;
		/// <summary>
		/// Return error status for function which using this dialog.
		/// </summary>
		private ErrStatus m_ErrStatus; 
		/// <summary>
		/// Revit Document.
		/// </summary>
		private DsDocument m_oDoc;
		/// <summary>
		/// whether document already opened in ODM.
		/// </summary>
		private bool m_bIsDocAlreadyOpened;

		/// <summary>
		/// flag that is selected doc is WS .
		/// </summary>
		private bool m_bIsDocWorkShared;
		/// <summary>
		/// flag is doc version older.
		/// </summary>
		private bool m_bIsDocVerOlder;
		/// <summary>
		/// Is File opened from PWE.
		/// </summary>
		private bool m_bIsOpenFromPWE;
		/// <summary>
		/// Tell whether to show this controll in enabled state.
		/// </summary>
		private bool m_bDisableCreateLocalCopy = false;

		/// <summary>
		/// Initialize dialog using the document and the dialog type.
		/// </summary>
		/// <param name="oDoc"> Document to be opened.</param> 
		/// <param name="Type"> Type of the open dialog.</param>
		public RevitOpenDialog(DsDocument oDoc, OpenDlgType Type)
		{
			//
			// Required for Windows Form Designer support
			//
		    bool bDisposing = false;
            // bDisposing becomes true only once construction finishes, so the finally block
            // disposes the form only when setup or InitializeComponent throws.
            try
            {
                m_odType = Type;
                m_oDoc = oDoc;
                m_bIsDocWorkShared = false;
                // A passed document is taken to mean the file is opened from PWE.
                m_bIsOpenFromPWE = (null != oDoc) ? true : false;
                m_bIsDocAlreadyOpened = false;

                // The UI culture is switched to the storage culture only while InitializeComponent
                // loads its resources, so the controls get that culture's texts; the previous
                // culture is restored afterwards.
                CultureInfo PrevCultInfo = Thread.CurrentThread.CurrentUICulture;
                Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;

                InitializeComponent();

                Thread.CurrentThread.CurrentUICulture = PrevCultInfo;

                bDisposing = true;
            }
            finally
            {
                if (!bDisposing)
                    base.Dispose(true);
            }
		}

		/// <summary>
		/// Initialize dialog without a document.
		/// </summary>
		public RevitOpenDialog()
		{
		    bool bDisposing = false;
            try
            {
                CultureInfo PrevCultInfo = Thread.CurrentThread.CurrentUICulture;
                Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;

                InitializeComponent();

                Thread.CurrentThread.CurrentUICulture = PrevCultInfo;

                bDisposing = true;
            }
            finally
            {
                if (!bDisposing)
                    base.Dispose(true);
            }
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		void Dispose()
		{	
			if( components != null )
				components.Dispose();
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{   
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitOpenDialog));
            this.lblSelectFile = new System.Windows.Forms.Label();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.btnBrowse = new System.Windows.Forms.Button();
            this.btnOpen = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.gpbWorksharing = new System.Windows.Forms.GroupBox();
            this.chbCreateLoc = new System.Windows.Forms.CheckBox();
            this.chbDetach = new System.Windows.Forms.CheckBox();
            this.chbAudit = new System.Windows.Forms.CheckBox();
            this.gpbWorkSet = new System.Windows.Forms.GroupBox();
            this.rbtAll = new System.Windows.Forms.RadioButton();
            this.rbtLastViewed = new System.Windows.Forms.RadioButton();
            this.rbtEditable = new System.Windows.Forms.RadioButton();
            this.rbtSpecify = new System.Windows.Forms.RadioButton();
            this.gpbWorksharing.SuspendLayout();
            this.gpbWorkSet.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblSelectFile
            // 
            resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
            this.lblSelectFile.Name = "lblSelectFile";
            // 
            // txtFileName
            // 
            this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            // 
            // btnBrowse
            // 
            resources.ApplyResources(this.btnBrowse, "btnBrowse");
            this.btnBrowse.Name = "btnBrowse";
            this.btnBrowse.UseVisualStyleBackColor = true;
            this.btnBrowse.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // btnOpen
            // 
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;
            this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // gpbWorksharing
            // 
            this.gpbWorksharing.Controls.Add(this.chbCreateLoc);
            this.gpbWorksharing.Controls.Add(this.chbDetach);
            resources.ApplyResources(this.gpbWorksharing, "gpbWorksharing");
            this.gpbWorksharing.Name = "gpbWorksharing";
            this.gpbWorksharing.TabStop = false;
            // 
            // chbCreateLoc
            // 
            resources.ApplyResources(this.chbCreateLoc, "chbCreateLoc");
            this.chbCreateLoc.Name = "chbCreateLoc";
            this.chbCreateLoc.UseVisualStyleBackColor = true;
            this.chbCreateLoc.CheckedChanged += new System.EventHandler(this.chbCreateLoc_CheckedChanged);
            // 
            // chbDetach
            // 
            resources.ApplyResources(this.chbDetach, "chbDetach");
            this.chbDetach.Name = "chbDetach";
            this.chbDetach.UseVisualStyleBackColor = true;
            this.chbDetach.CheckedChanged += new System.EventHandler(this.chbDetach_CheckedChanged);
            // 
            // chbAudit
            // 
            resources.ApplyResources(this.chbAudit, "chbAudit");
            this.chbAudit.Name = "chbAudit";
            this.chbAudit.UseVisualStyleBackColor = true;
            this.chbAudit.CheckedChanged += new System.EventHandler(this.chbAudit_CheckedChanged);
            // 
            // gpbWorkSet
            // 
            this.gpbWorkSet.Controls.Add(this.rbtAll);
            this.gpbWorkSet.Controls.Add(this.rbtLastViewed);
            this.gpbWorkSet.Controls.Add(this.rbtEditable);
            this.gpbWorkSet.Controls.Add(this.rbtSpecify);
            resources.ApplyResources(this.gpbWorkSet, "gpbWorkSet");
            this.gpbWorkSet.Name = "gpbWorkSet";
            this.gpbWorkSet.TabStop = false;
            // 
            // rbtAll
            // 
            resources.ApplyResources(this.rbtAll, "rbtAll");
            this.rbtAll.Name = "rbtAll";
            this.rbtAll.TabStop = true;
            this.rbtAll.UseVisualStyleBackColor = true;
            this.rbtAll.CheckedChanged += new System.EventHandler(this.rbtAll_CheckedChanged);
            // 
            // rbtLastViewed
            // 
            resources.ApplyResources(this.rbtLastViewed, "rbtLastViewed");
            this.rbtLastViewed.Checked = true;
            this.rbtLastViewed.Name = "rbtLastViewed";
            this.rbtLastViewed.TabStop = true;
            this.rbtLastViewed.UseVisualStyleBackColor = true;
            this.rbtLastViewed.CheckedChanged += new System.EventHandler(this.rbtLastViewed_CheckedChanged);
            // 
            // rbtEditable
            // 
            resources.ApplyResources(this.rbtEditable, "rbtEditable");
            this.rbtEditable.Name = "rbtEditable";
            this.rbtEditable.TabStop = true;
            this.rbtEditable.UseVisualStyleBackColor = true;
            this.rbtEditable.CheckedChanged += new System.EventHandler(this.rbtEditable_CheckedChanged);
            // 
            // rbtSpecify
            // 
            resources.ApplyResources(this.rbtSpecify, "rbtSpecify");
            this.rbtSpecify.Name = "rbtSpecify";
            this.rbtSpecify.TabStop = true;
            this.rbtSpecify.UseVisualStyleBackColor = true;
            this.rbtSpecify.CheckedChanged += new System.EventHandler(this.rbtSpecify_CheckedChanged);
            // 
            // RevitOpenDialog
            // 
            this.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.gpbWorkSet);
            this.Controls.Add(this.chbAudit);
            this.Controls.Add(this.gpbWorksharing);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.btnBrowse);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblSelectFile);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RevitOpenDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Load += new System.EventHandler(this.RevitOpenDialog_Load);
            this.gpbWorksharing.ResumeLayout(false);
            this.gpbWorksharing.PerformLayout();
            this.gpbWorkSet.ResumeLayout(false);
            this.gpbWorkSet.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion
		
		private void chbAudit_CheckedChanged(object sender, System.EventArgs e)
		{
			if (true == chbAudit.Checked)
			{
				// Answering No unchecks the box, which fires this handler again with Checked
				// false, so no second prompt appears.
				if (DialogResult.No == 
					MessageBox.Show(this, LocalizedStrings.AuditWarningMsgBoxMessage, 
					LocalizedStrings.AuditWarningMsgBoxTitle,
					MessageBoxButtons.YesNo, MessageBoxIcon.Question))
				{
					chbAudit.Checked = false;
				}
			}
		}

		private void chbDetach_CheckedChanged(object sender, System.EventArgs e)
		{
			if (true == chbDetach.Checked)
			{
				DialogResult MsgBoxRes = 
					MessageBox.Show(this, LocalizedStrings.DetachWarningMsgBoxMessage, 
					LocalizedStrings.DetachWarningMsgBoxTitle,
					MessageBoxButtons.YesNo, MessageBoxIcon.Question);
				
				// Detach and create-local exclude each other, so confirming detach clears
				// create-local.
				if (DialogResult.Yes == MsgBoxRes)
				{
					if (chbCreateLoc.Checked)
					{
						chbCreateLoc.Checked = false;
					}
				}
				else if (DialogResult.No == MsgBoxRes)
				{
					chbDetach.Checked = false;
				}
			}
		}

		private void chbCreateLoc_CheckedChanged(object sender, System.EventArgs e)
		{
			// Checking create-local clears detach, the reverse of the rule in
			// chbDetach_CheckedChanged.
			if (true == chbDetach.Checked && true == chbCreateLoc.Checked)
			{
				chbDetach.Checked = false;
			}
		}

		private void ValidateRadioBTNState()
		{
			// This runs both for the button being cleared and for the one being set, and each time
			// reads whichever button is now checked, so the last call leaves the right state.
			// rbtLastViewed is set checked before its handler is attached, so m_wsState keeps its
			// default value until a radio button changes.
			if (rbtAll.Checked)
			{
				m_wsState = WorkSetState.All; 	
			}
			else if (rbtEditable.Checked)
			{
				m_wsState = WorkSetState.ActiveOnly;	
			}
			else if (rbtLastViewed.Checked)
			{
				m_wsState = WorkSetState.LastViewed;
			}
			else if (rbtSpecify.Checked)
			{
				m_wsState = WorkSetState.UserSpecify;
			}
		}

		private void rbtAll_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidateRadioBTNState();
		}

		private void rbtEditable_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidateRadioBTNState();
		}

		private void rbtLastViewed_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidateRadioBTNState();
		}

		private void rbtSpecify_CheckedChanged(object sender, System.EventArgs e)
		{
			ValidateRadioBTNState();
		}

		void ResetCheckBoxesState()
		{
			// Create-local starts checked only for a central file; detach is always cleared.
			bool bCheked = ((null != m_oDoc) && m_oDoc.DocType == DocType.CentralFile);
			chbCreateLoc.Checked = bCheked;
			if (true == chbDetach.Checked) chbDetach.Checked = false;
		}
	
		void ValidateGroupBoxState()
		{
			// Both group boxes are enabled only when there is a document and it is marked
			// workshared.
			bool bEnabled = (null != m_oDoc && m_bIsDocWorkShared);
			gpbWorkSet.Enabled = bEnabled;
			gpbWorksharing.Enabled = bEnabled;
			// Create-local also needs a central file that is not an older version, is writable and
			// is not read-only. m_bDisableCreateLocalCopy forces it disabled and unchecked
			// whatever the document state.
			bool bEnabledCreateLocal = bEnabled && m_oDoc.DocType == DocType.CentralFile && !m_bIsDocVerOlder && m_oDoc.IsWritable && !m_oDoc.IsReadOnly;
			if (m_bDisableCreateLocalCopy == true)
				chbCreateLoc.Enabled = false;
			else
				chbCreateLoc.Enabled = bEnabledCreateLocal;
			
			bool bChecked;
			if (m_bDisableCreateLocalCopy == true)
				bChecked = false;
			else
				bChecked = bEnabledCreateLocal;
			
			// Checking create-local fires its handler, which already clears detach; detach is also
			// cleared here for the case where create-local stays unchecked.
			chbCreateLoc.Checked = bChecked;
			chbDetach.Checked = false;
		
			btnOpen.Enabled = (m_oDoc != null ? true : false);
		}

		private void btnBrowse_Click(object sender, System.EventArgs e)
		{
		}

		private void RevitOpenDialog_Load(object sender, System.EventArgs e)
		{
			DsDocument doc = m_oDoc;
			if (null == doc)
			{
				Close();
				return;
			}
			txtFileName.Text = doc.AppFilePath;
			txtFileName.Select(0, 0);
			bool bIsAnyOpened;
			// A local copy is checked by its central file's path; other document types, and a
			// local copy without a central file, skip the check.
			if (doc.DocType == DocType.CentralFile)
			{
				bIsAnyOpened = DocStorage.Instance.IsDocumentOpenedInApp(doc.AppFilePath);
			}
			else if (doc.DocType == DocType.LocalFile && null != doc.CentralFile)
			{
				bIsAnyOpened = DocStorage.Instance.IsDocumentOpenedInApp(doc.CentralFile.AppFilePath);
			}
			else
			{
				ValidateGroupBoxState();
				return;
			}

			// An already-open file ends the dialog as canceled, then shows the error with the
			// application window as owner, because this form is already closing.
			if (bIsAnyOpened)
			{
				m_ErrStatus = ErrStatus.UserCanceled;
				Close();
				MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.DocumentAlreadyOpenedFromPW, LocalizedStrings.GeneralDlgTitle,
					MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				ValidateGroupBoxState();
			}
		}

		private void btnOpen_Click(object sender, System.EventArgs e)
		{
			// Pressing Open without a document reports UserSelectCancel instead of Success.
			if (null != m_oDoc)
			{
				m_ErrStatus = ErrStatus.Success;
			}
			else
			{
				m_ErrStatus = ErrStatus.UserSelectCancel;
			}
			Close();
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// The Cancel button also carries DialogResult.Cancel and is the form's CancelButton,
			// so Escape takes this path too.
			m_ErrStatus = ErrStatus.UserCanceled;
			Close();
		}

		void SetDefaultWorksetIndex(int lIndex)
		{
			// Index 1 and any unlisted value leave the current radio selection unchanged.
			switch(lIndex)
			{
				case 0:
					rbtAll.Checked = true;
					break;
				case 2:
					rbtEditable.Checked = true;
					break;
				case 3:
					rbtLastViewed.Checked = true;
					break;
				case 4:
					rbtSpecify.Checked = true;
					break;
			}
		}

		#region Public Members

		public WorkSetState GetWorkSetState()
		{
			return m_wsState;
		}

		public bool IsAudit()
		{
			return chbAudit.Checked;
		}
		
		public bool IsDetachFromCentral()
		{
			return chbDetach.Checked;
		}

		public bool IsCreateNewLocal()
		{
			return chbCreateLoc.Checked;
		}



		public DsDocument ResultDoc()
		{
			return m_oDoc;
		}

		public bool IsDocAlreadyOpen
		{
			get
			{
				return m_bIsDocAlreadyOpened;
			}
		}

		#endregion

        #region IDisposable Members
        
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose(bool disposing)
        {
            // Disposing releases the designer components through the private Dispose, then
            // disposes the base form even if that first step throws.
            if (disposing == true)
                try
                {  Dispose(); }
                finally { base.Dispose(true); }
            else
                base.Dispose(false);
        }
		#endregion dispose
	}
	#endregion			RevitOpenDialog	-------------------------------------------------------------
}
