/*
 * Shows a modal dialog of open options for one document: a read-only path, an audit option,
 * worksharing choices (create a local copy, detach) and a workset radio group. The document comes
 * through the constructor. The Load handler closes the form straight away when no document is
 * held, or when the document (or, for an RFA, its central file) is already open in the
 * application. Otherwise it sets which worksharing controls are enabled and checked. Check box
 * handlers ask for confirmation and keep detach and create-local exclusive, radio handlers keep
 * m_wsState in step, and the caller reads the choices and m_ErrStatus-driven outcome through the
 * getters after the form closes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Threading;
using System.Globalization;

using DS;
using System.Windows.Interop;

namespace PWRevitIntegr
{
	/// <summary>
	/// Summary description for RevitOpenDialog.
	/// </summary>
	public class RevitOpenDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblSelectFile;
		private System.Windows.Forms.TextBox txtFileName;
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
        /// Workset choice mirrored from the radio buttons by ValidateRadioBTNState and returned by
        /// GetWorkSetState.
        /// </summary>
        private WorkSetState m_wsState;
        private OpenDlgType m_odType;
        private ErrStatus m_ErrStatus;
        private DsDocument m_oDoc;

		private bool m_bIsDocAlreadyOpened;
        private bool m_bIsDocWorkShared;
        private bool m_bIsDocVerOlder;
        private bool m_bIsOpenFromPWE;
        private bool m_bDisableCreateLocalCopy;
        private bool m_bIsTransmitted;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

        public RevitOpenDialog(DsDocument oDoc, OpenDlgType Type)
        {
            m_odType = Type;
            m_oDoc = oDoc;
            m_bIsDocWorkShared = false;
            // m_bIsOpenFromPWE is true exactly when a document was supplied.
            m_bIsOpenFromPWE = (null != oDoc);
            m_bIsDocAlreadyOpened = false;
            m_bDisableCreateLocalCopy = false;
            m_bIsTransmitted = false;

            // The culture is switched only while the designer resources are applied, so the labels
            // come out localized and the thread's own culture is restored afterwards.
            CultureInfo saveCulture = Thread.CurrentThread.CurrentUICulture;
            Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            Thread.CurrentThread.CurrentUICulture = saveCulture;
        }

        /// <summary>
        /// This constructor leaves m_oDoc null, so RevitOpenDialog_Load closes the form at once.
        /// </summary>
        public RevitOpenDialog()
        {
            CultureInfo saveCulture = Thread.CurrentThread.CurrentUICulture;
            Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;

            InitializeComponent();
            Thread.CurrentThread.CurrentUICulture = saveCulture;


        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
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
		

        /// <summary>
        /// Turning audit on needs confirmation. Answering No unchecks the box, which re-enters this
        /// handler with Checked false and so asks nothing more.
        /// </summary>
        private void chbAudit_CheckedChanged(object sender, System.EventArgs e)
        {
            if (chbAudit.Checked)
            {
                if (DialogResult.No ==
                    MessageBox.Show(this, LocalizedStrings.AuditWarningMsgBoxMessage, LocalizedStrings.AuditWarningMsgBoxTitle,
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                {
                    chbAudit.Checked = false;
                }
            }
        }

        /// <summary>
        /// Confirming detach clears create-local so the two options never stay checked together,
        /// and declining reverts the box. Unchecking re-enters the handler with Checked false,
        /// which prompts nothing.
        /// </summary>
        private void chbDetach_CheckedChanged(object sender, System.EventArgs e)
        {
            if (chbDetach.Checked)
            {
                DialogResult answer = MessageBox.Show(this, LocalizedStrings.DetachWarningMsgBoxMessage, LocalizedStrings.DetachWarningMsgBoxTitle,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (DialogResult.Yes == answer)
                {
                    if (chbCreateLoc.Checked)
                        chbCreateLoc.Checked = false;
                }
                else if (DialogResult.No == answer)
                    chbDetach.Checked = false;
            }
        }

        /// <summary>
        /// Checking create-local silently clears detach. The resulting detach event has Checked
        /// false, so no warning appears.
        /// </summary>
        private void chbCreateLoc_CheckedChanged(object sender, System.EventArgs e)
        {
            if (chbDetach.Checked && chbCreateLoc.Checked)
                chbDetach.Checked = false;
        }

        /// <summary>
        /// A switch between radio buttons raises CheckedChanged on both the old and the new button.
        /// Reading all four states each time leaves m_wsState at whichever one is checked. If none
        /// is checked, the previous value is kept.
        /// </summary>
        private void ValidateRadioBTNState()
        {
            if (rbtAll.Checked)
                m_wsState = WorkSetState.WSS_AllOpen;
            else if (rbtEditable.Checked)
                m_wsState = WorkSetState.WSS_EditableOnly;
            else if (rbtLastViewed.Checked)
                m_wsState = WorkSetState.WSS_Default;
            else if (rbtSpecify.Checked)
                m_wsState = WorkSetState.WSS_Custom;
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

        /// <summary>
        /// Create-local starts checked only for an RVT document, and detach always starts cleared.
        /// </summary>
        private void ResetCheckBoxesState()
        {
            bool bIsRVTFile = false;
            if (null != m_oDoc && DocType.RVT == m_oDoc.DocType)
                bIsRVTFile = true;

            chbCreateLoc.Checked = bIsRVTFile;
            chbDetach.Checked = false;
        }

        /// <summary>
        /// Decides the initial enabled and checked state of the worksharing controls from the held
        /// document and the m_bIs flags.
        /// </summary>
        private void ValidateGroupBoxState()
        {
			// The workset and worksharing groups are usable only for a held, work-shared document
			// that is not transmitted.
			bool bIsControlsEnable = false;
            if (null != m_oDoc && m_bIsDocWorkShared)
				bIsControlsEnable = (!(m_bIsTransmitted));
            
            gpbWorkSet.Enabled = bIsControlsEnable;
            gpbWorksharing.Enabled = bIsControlsEnable;

			// Because bIsControlsEnable is false whenever m_oDoc is null, the && short-circuit
			// keeps m_oDoc.DocType from being read on a null document. Example: a work-shared,
			// non-transmitted RVT of the current version that is writable and not read-only, with
			// m_bDisableCreateLocalCopy false, gets create-local both enabled and checked.
			bool bIsEditableRVT = bIsControlsEnable && (DocType.RVT == m_oDoc.DocType) && 
                (false == m_bIsDocVerOlder) && m_oDoc.IsWritable && false == m_oDoc.IsReadOnly;

			chbCreateLoc.Enabled = (bIsEditableRVT && (!m_bDisableCreateLocalCopy));
			chbCreateLoc.Checked = (bIsEditableRVT && (!m_bDisableCreateLocalCopy));
            if (null != m_oDoc && m_bIsDocWorkShared)
            {
				// For a transmitted work-shared document, detach is forced on and locked, though
				// its group is already disabled.
				chbDetach.Checked = m_bIsTransmitted;
                chbDetach.Enabled = (!m_bIsTransmitted);
            }
            else
                chbDetach.Checked = false;
            
            // The detach handler is attached only after the checked states above are set, so these
            // assignments do not pop up the detach warning.
            chbDetach.CheckedChanged +=
                new System.EventHandler(this.chbDetach_CheckedChanged);

            // OK Button state
            btnOpen.Enabled = (null != m_oDoc);
        }

        /// <summary>
        /// Runs before the form is first shown and may close it immediately, in which case the
        /// caller gets the dialog back without any user input.
        /// </summary>
        private void RevitOpenDialog_Load(object sender, System.EventArgs e)
        {
            DsDocument oDoc = m_oDoc;
            if (null == oDoc)
            {
                this.Close();
                return;
            }

            txtFileName.Text = oDoc.AppFilePath;
            // Puts the caret at the start with nothing selected, so the path is not shown
            // highlighted.
            txtFileName.Select(0, 0);
            if ((DocType.RVT == m_oDoc.DocType) &&
                DocStorage.Instance.IsDocumentOpenedInApp(m_oDoc.AppFilePath))
            {
                // The status is set before closing, and the error box is owned by the application
                // window because this form is already closing.
                m_ErrStatus = ErrStatus.ES_NotOpen;
                this.Close();
                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.DocumentAlreadyOpenedFromPW,
                    LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);

                return;
            }
            else if ((DocType.RFA == m_oDoc.DocType) && null != m_oDoc.CentralFile 
                && DocStorage.Instance.IsDocumentOpenedInApp(m_oDoc.CentralFile.AppFilePath))
            {
                m_ErrStatus = ErrStatus.ES_NotOpen;
                this.Close();
                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.DocumentAlreadyOpenedFromPW,
                    LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);

                return;
            }

            ValidateGroupBoxState();
        }

        private void btnOpen_Click(object sender, System.EventArgs e)
        {
            // Success is reported only when a document is held, and the form closes either way.
            m_ErrStatus = (null != m_oDoc) ? ErrStatus.ES_Success : ErrStatus.ES_Failure;

            this.Close();
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            m_ErrStatus = ErrStatus.ES_NotOpen;
            this.Close();
        }

        /// <summary>
        /// Maps index 0, 2, 3 and 4 to the All, Editable, Last-viewed and Specify buttons. Index 1
        /// or any other value leaves the current selection unchanged. Setting Checked fires the
        /// radio handlers, so m_wsState follows.
        /// </summary>
        private void SetDefaultWorksetIndex(int lIndex)
        {
            switch (lIndex)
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

        /// <summary>
        /// Returns the value captured by the last radio change. rbtLastViewed is checked in
        /// InitializeComponent before its handler is attached, so until some button changes this is
        /// the field's default value.
        /// </summary>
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

        /// <summary>
        /// These getters read the live check box states after the dialog returns.
        /// </summary>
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
            get { return m_bIsDocAlreadyOpened; }
        }

    }
}
