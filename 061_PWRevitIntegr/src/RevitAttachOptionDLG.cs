/*
 * A modal dialog that asks how a linked Revit document should be positioned and whether all of its
 * worksets or specific ones are opened. The caller passes the document to the constructor and then
 * calls ShowAttachRvtLinkDialog, which shows the form over the application window. The Load
 * handler maps the positioning radio buttons to integer codes, leaving out the manual ones when
 * manual positioning is disabled. After the dialog closes, GetPositioningState and GetWorkSetState
 * return the user's choices. If the dialog did not end with OK, the document is closed and
 * ResultDoc returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.ComponentModel;
using System.Globalization;
using System.Resources;
using System.Threading;
namespace PWRevitIntegr
{
    public class RevitAttachOptionDLG : System.Windows.Forms.Form
    {
        private static long REVIT2016R2 = 20151007L;

        /// <summary>
        /// Maps each enabled positioning button to the code that GetPositioningState returns. It is
        /// filled only in the Load handler, so it stays empty until the form is shown.
        /// </summary>
        private Dictionary<RadioButton, Int32> m_positions;
        /// <summary>
        /// When true, the Load handler leaves the three manual buttons out of m_positions, so codes
        /// 3 to 5 can never be returned.
        /// </summary>
        private bool m_bDisableManualPositioning;

        private Button btnCancel;
        private Button btnOpen;
        private TextBox txtFileName;
        private Label lblSelectFile;
        private GroupBox grpPositioning;
        private GroupBox gpbWorkSet;
        private RadioButton rbtAll;
        private RadioButton rbtSpecify;
        private RadioButton rbtManualCenter;
        private RadioButton rbtManualBasePoint;
        private RadioButton rbtManualOrigin;
        private RadioButton rbtAutoOriginToOrigin;
        private RadioButton rbtAutoBySharedCoordinates;
        private RadioButton rbtAutoProjectBasePoint;
        private RadioButton rbtAutoCenterToCenter;

        private WorkSetState m_wsState;
        /// <summary>
        /// Set only by the Open and Cancel handlers and returned by ShowAttachRvtLinkDialog. If the
        /// form closes itself during Load, it keeps its default value.
        /// </summary>
        private DS.ErrStatus m_ErrStatus;
        private DS.DsDocument m_oDoc;

        private System.ComponentModel.Container components;

        private void Init()
        {
            // ApplyResources in InitializeComponent picks localized text from the current UI
            // culture, so the dialog's text follows PWCulture rather than the thread's own
            // culture.
            CultureInfo oldCulture = Thread.CurrentThread.CurrentUICulture;// swap active culture with PWCulture
            Thread.CurrentThread.CurrentUICulture = DS.DocStorage.Instance.PWCulture;

            InitializeComponent();

            Thread.CurrentThread.CurrentUICulture = oldCulture;// give culture back

            // These defaults match the buttons that InitializeComponent checks at start: rbtAll
            // and center-to-center.
            m_wsState = WorkSetState.open_All;
            m_oDoc = null;
            m_bDisableManualPositioning = false;
            m_positions = new Dictionary<RadioButton, int>();
        }

        public RevitAttachOptionDLG(DS.DsDocument oDocToAttach, bool bDisableManualPositioning)
        {
            bool bCtorOk = false;

            try
            {
                Init();

                m_oDoc = oDocToAttach;
                m_bDisableManualPositioning = bDisableManualPositioning;

                bCtorOk = true;
            }
            finally
            {
                // If Init threw, the half-built form is released here and the exception still
                // leaves the constructor.
                if (bCtorOk == false)
                {
                    base.Dispose(true);
                }
            }
        }

        public RevitAttachOptionDLG()
        {
            bool bCtorOk = false;

            try
            {
                Init();

                bCtorOk = true;
            }
            finally
            {
                if (bCtorOk == false)
                {
                    base.Dispose(true);
                }
            }
        }

        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    OnDispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private void OnDispose()
        {
            if (components != null)
                components.Dispose();
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(RevitAttachOptionDLG));
            this.btnCancel = new Button();
            this.btnOpen = new Button();
            this.txtFileName = new TextBox();
            this.lblSelectFile = new Label();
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
            this.grpPositioning.SuspendLayout();
            this.gpbWorkSet.SuspendLayout();
            this.SuspendLayout();
            //
            // btnCancel
            //
            this.btnCancel.DialogResult = DialogResult.Cancel;
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            //
            // btnOpen
            //
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;
            this.btnOpen.Click += new EventHandler(this.btnOpen_Click);
            //
            // txtFileName
            //
            this.txtFileName.BorderStyle = BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            //
            // lblSelectFile
            //
            resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
            this.lblSelectFile.Name = "lblSelectFile";
            //
            // grpPositioning
            //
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
            //
            // rbtAutoProjectBasePoint
            //
            resources.ApplyResources(this.rbtAutoProjectBasePoint, "rbtAutoProjectBasePoint");
            this.rbtAutoProjectBasePoint.Name = "rbtAutoProjectBasePoint";
            this.rbtAutoProjectBasePoint.TabStop = true;
            this.rbtAutoProjectBasePoint.UseVisualStyleBackColor = true;
            //
            // rbtManualCenter
            //
            resources.ApplyResources(this.rbtManualCenter, "rbtManualCenter");
            this.rbtManualCenter.Name = "rbtManualCenter";
            this.rbtManualCenter.UseVisualStyleBackColor = true;
            //
            // rbtManualBasePoint
            //
            resources.ApplyResources(this.rbtManualBasePoint, "rbtManualBasePoint");
            this.rbtManualBasePoint.Name = "rbtManualBasePoint";
            this.rbtManualBasePoint.TabStop = true;
            this.rbtManualBasePoint.UseVisualStyleBackColor = true;
            //
            // rbtManualOrigin
            //
            resources.ApplyResources(this.rbtManualOrigin, "rbtManualOrigin");
            this.rbtManualOrigin.Name = "rbtManualOrigin";
            this.rbtManualOrigin.TabStop = true;
            this.rbtManualOrigin.UseVisualStyleBackColor = true;
            //
            // rbtAutoOriginToOrigin
            //
            resources.ApplyResources(this.rbtAutoOriginToOrigin, "rbtAutoOriginToOrigin");
            this.rbtAutoOriginToOrigin.Name = "rbtAutoOriginToOrigin";
            this.rbtAutoOriginToOrigin.TabStop = true;
            this.rbtAutoOriginToOrigin.UseVisualStyleBackColor = true;
            //
            // rbtAutoBySharedCoordinates
            //
            resources.ApplyResources(this.rbtAutoBySharedCoordinates, "rbtAutoBySharedCoordinates");
            this.rbtAutoBySharedCoordinates.Name = "rbtAutoBySharedCoordinates";
            this.rbtAutoBySharedCoordinates.TabStop = true;
            this.rbtAutoBySharedCoordinates.UseVisualStyleBackColor = true;
            //
            // rbtAutoCenterToCenter
            //
            resources.ApplyResources(this.rbtAutoCenterToCenter, "rbtAutoCenterToCenter");
            this.rbtAutoCenterToCenter.Checked = true;
            this.rbtAutoCenterToCenter.Name = "rbtAutoCenterToCenter";
            this.rbtAutoCenterToCenter.TabStop = true;
            this.rbtAutoCenterToCenter.UseVisualStyleBackColor = true;
            //
            // gpbWorkSet
            //
            this.gpbWorkSet.Controls.Add(this.rbtAll);
            this.gpbWorkSet.Controls.Add(this.rbtSpecify);
            resources.ApplyResources(this.gpbWorkSet, "gpbWorkSet");
            this.gpbWorkSet.Name = "gpbWorkSet";
            this.gpbWorkSet.TabStop = false;
            //
            // rbtAll
            //
            resources.ApplyResources(this.rbtAll, "rbtAll");
            this.rbtAll.Checked = true;
            this.rbtAll.Name = "rbtAll";
            this.rbtAll.TabStop = true;
            this.rbtAll.UseVisualStyleBackColor = true;
            this.rbtAll.CheckedChanged += new EventHandler(this.rbtAll_CheckedChanged);
            //
            // rbtSpecify
            //
            resources.ApplyResources(this.rbtSpecify, "rbtSpecify");
            this.rbtSpecify.Name = "rbtSpecify";
            this.rbtSpecify.TabStop = true;
            this.rbtSpecify.UseVisualStyleBackColor = true;
            this.rbtSpecify.CheckedChanged += new EventHandler(this.rbtSpecify_CheckedChanged);
            //
            // RevitAttachOptionDLG
            //
            this.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.gpbWorkSet);
            this.Controls.Add(this.grpPositioning);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblSelectFile);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RevitAttachOptionDLG";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Load += new EventHandler(this.RevitAttachOptionDLG_Load);
            this.grpPositioning.ResumeLayout(false);
            this.grpPositioning.PerformLayout();
            this.gpbWorkSet.ResumeLayout(false);
            this.gpbWorkSet.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void RevitAttachOptionDLG_Load(object sender, EventArgs e)
        {
            // With no document there is nothing to attach, so the form closes as soon as it loads.
            if (m_oDoc == null)
            {
                Close();
                return;
            }

            btnOpen.Enabled = true;
            txtFileName.Text = m_oDoc.AppFilePath;
            txtFileName.Select(0, 0);

            // The code is the button's place in this list. For example, shared coordinates gives 2
            // and manual center gives 5.
            m_positions.Add(rbtAutoCenterToCenter, 0);
            m_positions.Add(rbtAutoOriginToOrigin, 1);
            m_positions.Add(rbtAutoBySharedCoordinates, 2);
            if (!m_bDisableManualPositioning)
            {
                m_positions.Add(rbtManualOrigin, 3);
                m_positions.Add(rbtManualBasePoint, 4);
                m_positions.Add(rbtManualCenter, 5);
            }

            // Only the buttons that were added to the map are enabled here.
            foreach (RadioButton rbt in m_positions.Keys)
            {
                rbt.Enabled = true;
            }
        }

        private void btnOpen_Click(object sender, EventArgs e)
        {
            // Open reports Fail when no document was given.
            if (m_oDoc == null)
            {
                m_ErrStatus = DS.ErrStatus.Fail;
            }
            else
            {
                m_ErrStatus = DS.ErrStatus.OK;

            }

            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            m_ErrStatus = DS.ErrStatus.OK_CANCELLED;
            Close();
        }

        private void rbtAll_CheckedChanged(object sender, EventArgs e)
        {
            ValidateWorkSetRadioBTNState();
        }

        private void rbtSpecify_CheckedChanged(object sender, EventArgs e)
        {
            ValidateWorkSetRadioBTNState();
        }

        /// <summary>
        /// If neither button is checked, for example while a change is in progress, m_wsState keeps
        /// its previous value.
        /// </summary>
        private void ValidateWorkSetRadioBTNState()
        {
            if (rbtAll.Checked == true)
            {
                m_wsState = WorkSetState.open_All;
            }
            else if (rbtSpecify.Checked == true)
            {
                m_wsState = WorkSetState.open_Specify;
            }

            return;
        }

        public WorkSetState GetWorkSetState()
        {
            return m_wsState;
        }

        public Int32 GetPositioningState()
        {
            // Returns the code of the first checked button in the map. It returns 0, the same code
            // as center-to-center, when the map is empty or the checked button is not in it.
            foreach (RadioButton rbt in m_positions.Keys)
            {
                if (rbt.Checked == true)
                {
                    return m_positions[rbt];
                }
            }
            return 0;
        }

        public DS.DsDocument ResultDoc()
        {
            return m_oDoc;
        }

        public DS.ErrStatus ShowAttachRvtLinkDialog()
        {
            // Without a document the dialog is never shown, and the stored status is returned
            // unchanged.
            if (m_oDoc == null)
            {
                return m_ErrStatus;
            }

            ShowDialog(RevitPlugin.Instance.GetAppWindow());
            // After Cancel or Fail the document is closed and the reference is dropped, so a later
            // ResultDoc call gives null.
            if (m_ErrStatus != DS.ErrStatus.OK)
            {
                DS.DsDocument oDoc = m_oDoc;
                if (oDoc != null)
                {
                    oDoc.Close();
                    m_oDoc = null;
                }
            }
            return m_ErrStatus;
        }
    }
}
