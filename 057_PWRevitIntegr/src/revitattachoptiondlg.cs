/*
 * Runs a modal dialog that asks how to attach the Revit file held by a DsDocument: which worksets
 * to open and which positioning mode to use. On load it checks the file and closes at once if the
 * file is unsupported or has the wrong version. Otherwise it fills a combo box with the
 * positioning radio buttons' texts. The Open and Cancel handlers record an ErrStatus.
 * ShowAttachRvtLinkDialog then closes and drops the document unless that status is success.
 * Afterwards callers read GetWorkSetState, GetPositioningState and ResultDoc.
 */
namespace PWRevitIntegr
{
    using DS;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Globalization;
    using System.IO;
    using System.Runtime.ExceptionServices;
    using System.Threading;
    using System.Windows.Forms;

    public class RevitAttachOptionDLG : Form
    {
        /// <summary>
        /// When true, Load leaves the three manual entries out of the combo, so GetPositioningState
        /// yields 0 to 3 instead of 0 to 6.
        /// </summary>
        private bool m_bDisableManualPositioning;
        public ComboBox cmbPositioning;
        private Container components;
        private static long REVIT2016R2 = 20151007L;
        private Button btnCancel;
        private Button btnOpen;
        private Label lblFileName;
        private GroupBox grpPositioning;
        private GroupBox gpbWorkSet;
        private RadioButton rbtAll;
        private RadioButton rbtSpecify;
        public Label lblPositioning;
        private RadioButton rbtManualCenter;
        private RadioButton rbtManualBasePoint;
        private RadioButton rbtManualOrigin;
        private RadioButton rbtAutoOriginToOrigin;
        private RadioButton rbtAutoBySharedCoordinates;
        private RadioButton rbtAutoProjectBasePoint;
        private RadioButton rbtAutoCenterToCenter;
        /// <summary>
        /// Starts as open-all, which matches rbtAll being checked by default.
        /// ValidateWorkSetRadioBTNState keeps it in step with the radio buttons.
        /// </summary>
        private WorkSetState m_wsState;
        /// <summary>
        /// Set only by the Open and Cancel handlers. The Enter and Escape keys reach those handlers
        /// through AcceptButton and CancelButton.
        /// </summary>
        private ErrStatus m_ErrStatus;
        private DsDocument m_oDoc;

        private void Init()
        {
            // The designer code loads its texts for the current UI culture. The plugin's culture
            // is therefore swapped in only for InitializeComponent, and the thread's own culture
            // is restored afterwards.
            CultureInfo currentUICulture = Thread.CurrentThread.CurrentUICulture;
            Thread.CurrentThread.CurrentUICulture = DocStorage.Instance.PWCulture;
            this.InitializeComponent();
            Thread.CurrentThread.CurrentUICulture = currentUICulture;
            this.m_wsState = WorkSetState.REVITROOF_ATTACH_WORKSET_OPEN_ALL;
            this.m_oDoc = null;
            this.m_bDisableManualPositioning = false;
        }

        public RevitAttachOptionDLG(DsDocument oDocToAttach, bool bDisableManualPositioning)
        {
            // If Init or the assignments throw, the finally disposes the partly built form before
            // the exception propagates.
            bool bSucceeded = false;
            try
            {
                this.Init();
                this.m_oDoc = oDocToAttach;
                this.m_bDisableManualPositioning = bDisableManualPositioning;
                bSucceeded = true;
            }
            finally
            {
                if (!bSucceeded)
                {
                    base.Dispose(true);
                }
            }
        }

        public RevitAttachOptionDLG()
        {
            bool bSucceeded = false;
            try
            {
                this.Init();
                bSucceeded = true;
            }
            finally
            {
                if (!bSucceeded)
                {
                    base.Dispose(true);
                }
            }
        }

        private void DisposeComponents()
        {
            if (this.components != null)
            {
                this.components.Dispose();
            }
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(RevitAttachOptionDLG));
            this.btnCancel = new Button();
            this.btnOpen = new Button();
            this.lblFileName = new Label();
            this.grpPositioning = new GroupBox();
            this.rbtAutoProjectBasePoint = new RadioButton();
            this.rbtManualCenter = new RadioButton();
            this.rbtManualBasePoint = new RadioButton();
            this.rbtManualOrigin = new RadioButton();
            this.rbtAutoOriginToOrigin = new RadioButton();
            this.rbtAutoBySharedCoordinates = new RadioButton();
            this.rbtAutoCenterToCenter = new RadioButton();
            this.gpbWorkSet = new GroupBox();
            this.rbtAll = new RadioButton();
            this.rbtSpecify = new RadioButton();
            this.cmbPositioning = new ComboBox();
            this.lblPositioning = new Label();
            this.grpPositioning.SuspendLayout();
            this.gpbWorkSet.SuspendLayout();
            base.SuspendLayout();
            this.btnCancel.DialogResult = DialogResult.Cancel;
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;
            this.btnOpen.Click += new EventHandler(this.btnOpen_Click);
            this.lblFileName.AutoEllipsis = true;
            resources.ApplyResources(this.lblFileName, "lblFileName");
            this.lblFileName.Name = "lblFileName";
            this.grpPositioning.Controls.Add(this.rbtAutoProjectBasePoint);
            this.grpPositioning.Controls.Add(this.rbtManualCenter);
            this.grpPositioning.Controls.Add(this.rbtManualBasePoint);
            this.grpPositioning.Controls.Add(this.rbtManualOrigin);
            this.grpPositioning.Controls.Add(this.rbtAutoOriginToOrigin);
            this.grpPositioning.Controls.Add(this.rbtAutoBySharedCoordinates);
            this.grpPositioning.Controls.Add(this.rbtAutoCenterToCenter);
            resources.ApplyResources(this.grpPositioning, "grpPositioning");
            this.grpPositioning.Name = "grpPositioning";
            this.grpPositioning.TabStop = false;
            resources.ApplyResources(this.rbtAutoProjectBasePoint, "rbtAutoProjectBasePoint");
            this.rbtAutoProjectBasePoint.Name = "rbtAutoProjectBasePoint";
            this.rbtAutoProjectBasePoint.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.rbtManualCenter, "rbtManualCenter");
            this.rbtManualCenter.Name = "rbtManualCenter";
            this.rbtManualCenter.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.rbtManualBasePoint, "rbtManualBasePoint");
            this.rbtManualBasePoint.Name = "rbtManualBasePoint";
            this.rbtManualBasePoint.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.rbtManualOrigin, "rbtManualOrigin");
            this.rbtManualOrigin.Name = "rbtManualOrigin";
            this.rbtManualOrigin.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.rbtAutoOriginToOrigin, "rbtAutoOriginToOrigin");
            this.rbtAutoOriginToOrigin.Name = "rbtAutoOriginToOrigin";
            this.rbtAutoOriginToOrigin.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.rbtAutoBySharedCoordinates, "rbtAutoBySharedCoordinates");
            this.rbtAutoBySharedCoordinates.Name = "rbtAutoBySharedCoordinates";
            this.rbtAutoBySharedCoordinates.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.rbtAutoCenterToCenter, "rbtAutoCenterToCenter");
            this.rbtAutoCenterToCenter.Checked = true;
            this.rbtAutoCenterToCenter.Name = "rbtAutoCenterToCenter";
            this.rbtAutoCenterToCenter.TabStop = true;
            this.rbtAutoCenterToCenter.UseVisualStyleBackColor = true;
            this.gpbWorkSet.Controls.Add(this.rbtAll);
            this.gpbWorkSet.Controls.Add(this.rbtSpecify);
            resources.ApplyResources(this.gpbWorkSet, "gpbWorkSet");
            this.gpbWorkSet.Name = "gpbWorkSet";
            this.gpbWorkSet.TabStop = false;
            resources.ApplyResources(this.rbtAll, "rbtAll");
            this.rbtAll.Checked = true;
            this.rbtAll.Name = "rbtAll";
            this.rbtAll.TabStop = true;
            this.rbtAll.UseVisualStyleBackColor = true;
            this.rbtAll.CheckedChanged += new EventHandler(this.rbtAll_CheckedChanged);
            resources.ApplyResources(this.rbtSpecify, "rbtSpecify");
            this.rbtSpecify.Name = "rbtSpecify";
            this.rbtSpecify.TabStop = true;
            this.rbtSpecify.UseVisualStyleBackColor = true;
            this.rbtSpecify.CheckedChanged += new EventHandler(this.rbtSpecify_CheckedChanged);
            this.cmbPositioning.DisplayMember = "1";
            this.cmbPositioning.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbPositioning.FormattingEnabled = true;
            resources.ApplyResources(this.cmbPositioning, "cmbPositioning");
            this.cmbPositioning.Name = "cmbPositioning";
            resources.ApplyResources(this.lblPositioning, "lblPositioning");
            this.lblPositioning.Name = "lblPositioning";
            base.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            base.AutoScaleMode = AutoScaleMode.Font;
            base.CancelButton = this.btnCancel;
            base.ControlBox = false;
            base.Controls.Add(this.lblPositioning);
            base.Controls.Add(this.cmbPositioning);
            base.Controls.Add(this.gpbWorkSet);
            base.Controls.Add(this.grpPositioning);
            base.Controls.Add(this.btnCancel);
            base.Controls.Add(this.btnOpen);
            base.Controls.Add(this.lblFileName);
            base.FormBorderStyle = FormBorderStyle.FixedDialog;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "RevitAttachOptionDLG";
            base.ShowIcon = false;
            base.ShowInTaskbar = false;
            base.Load += new EventHandler(this.RevitAttachOptionDLG_Load);
            this.grpPositioning.ResumeLayout(false);
            this.grpPositioning.PerformLayout();
            this.gpbWorkSet.ResumeLayout(false);
            this.gpbWorkSet.PerformLayout();
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        private void RevitAttachOptionDLG_Load(object sender, EventArgs e)
        {
            DsDocument mODoc = this.m_oDoc;
            if (mODoc == null)
            {
                this.Close();
            }
            else
            {
                // If the file is unreadable or has the wrong version, an error is shown and the
                // dialog closes. In that case m_ErrStatus keeps whatever value it had.
                RevitBasicFileInfo info = new RevitBasicFileInfo(mODoc.AppFilePath);
                if (!info.Valid)
                {
                    MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), string.Format(LocalizedStrings.UnsupportedFileMsg, Path.GetFileName(this.m_oDoc.AppFilePath)), LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    this.Close();
                }
                else if (!info.FileVersionCorrect)
                {
                    MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), string.Format(LocalizedStrings.IncorrectFileMsg, Path.GetFileName(this.m_oDoc.AppFilePath)), LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    this.Close();
                }
                else
                {
                    // A file that is not workshared disables the workset group, so the state stays
                    // open-all.
                    if (!info.WorkShared)
                    {
                        this.gpbWorkSet.Enabled = false;
                    }
                    this.lblFileName.Text = Path.GetFileName(this.m_oDoc.AppFilePath);
                    this.lblPositioning.Text = this.grpPositioning.Text;
                    // This order fixes the index returned by GetPositioningState: 0
                    // center-to-center, 1 origin-to-origin, 2 shared coordinates and 3 project
                    // base point. When manual positioning is allowed, 4 is manual origin, 5 manual
                    // base point and 6 manual center.
                    IList<string> list = new List<string> {
                        this.rbtAutoCenterToCenter.Text,
                        this.rbtAutoOriginToOrigin.Text,
                        this.rbtAutoBySharedCoordinates.Text,
                        this.rbtAutoProjectBasePoint.Text
                    };
                    if (!this.m_bDisableManualPositioning)
                    {
                        list.Add(this.rbtManualOrigin.Text);
                        list.Add(this.rbtManualBasePoint.Text);
                        list.Add(this.rbtManualCenter.Text);
                    }
                    // Binding a non-empty list selects its first entry, so index 0 is returned if
                    // the user changes nothing.
                    this.cmbPositioning.DataSource = list;
                    this.ActiveControl = this.cmbPositioning;
                }
            }
        }

        private void btnOpen_Click(object sender, EventArgs e)
        {
            // Pressing Open without a document reports an unexpected status rather than success.
            if (this.m_oDoc != null)
            {
                this.m_ErrStatus = ErrStatus.PW_SUCCESS;
            }
            else
            {
                this.m_ErrStatus = ErrStatus.PW_UNEXPECTED;
            }
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.m_ErrStatus = ErrStatus.PW_CANCEL;
            this.Close();
        }

        private void rbtAll_CheckedChanged(object sender, EventArgs e)
        {
            this.ValidateWorkSetRadioBTNState();
        }

        private void rbtSpecify_CheckedChanged(object sender, EventArgs e)
        {
            this.ValidateWorkSetRadioBTNState();
        }

        /// <summary>
        /// CheckedChanged fires both on the button that loses the check and on the one that gains
        /// it. The state follows whichever button is now checked, and stays unchanged if neither
        /// is.
        /// </summary>
        private void ValidateWorkSetRadioBTNState()
        {
            if (this.rbtAll.Checked)
            {
                this.m_wsState = WorkSetState.REVITROOF_ATTACH_WORKSET_OPEN_ALL;
            }
            else if (this.rbtSpecify.Checked)
            {
                this.m_wsState = WorkSetState.REVITROOF_ATTACH_WORKSET_OPEN_COSTUMIZED;
            }
        }

        public WorkSetState GetWorkSetState()
        {
            return this.m_wsState;
        }

        /// <summary>
        /// This is -1 when nothing is selected, for example when Load closed before binding any
        /// data.
        /// </summary>
        public int GetPositioningState()
        {
            return this.cmbPositioning.SelectedIndex;
        }

        public DsDocument ResultDoc()
        {
            return this.m_oDoc;
        }

        public ErrStatus ShowAttachRvtLinkDialog()
        {
            // Without a document the dialog is never shown, and the field's current value is
            // returned as it is.
            if (this.m_oDoc == null)
            {
                return this.m_ErrStatus;
            }
            // The ShowDialog result is ignored; the outcome comes from m_ErrStatus.
            base.ShowDialog(RevitPlugin.Instance.GetAppWindow());
            if (this.m_ErrStatus != ErrStatus.PW_SUCCESS)
            {
                // On any status other than success the document is closed and cleared, so
                // ResultDoc returns null afterwards. The caller keeps the document only on
                // success.
                DsDocument mODoc = this.m_oDoc;
                if (mODoc != null)
                {
                    mODoc.Close();
                    this.m_oDoc = null;
                }
            }
            return this.m_ErrStatus;
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The finally ensures base disposal still runs if disposing the components throws.
                // The finalizer path skips managed components.
                try
                {
                    this.DisposeComponents();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                base.Dispose(false);
            }
        }
    }
}
