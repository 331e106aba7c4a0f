using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using DocumentStorage;

namespace PWRevitIntegr
{
    public partial class RevitAttachOptionDLG : System.Windows.Forms.Form
    {
        public RevitAttachOptionDLG(DsDocument oDocToAttach, Boolean bDisableManualPositioning)
        {
            bool bSucceeded = false;
            try
            {
                CultureInfo objCurCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
                System.Threading.Thread.CurrentThread.CurrentUICulture = (CultureInfo)DocStorage.Instance.PWCulture;
                InitializeComponent();
                System.Threading.Thread.CurrentThread.CurrentUICulture = objCurCulture;

                m_wsState = WorkSetState.PW_RVT_ATTACH_WORKSET_ALL;
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_CENTER_TO_CENTER;

                m_oDoc = oDocToAttach;
                rbtManualCenter.Enabled = !bDisableManualPositioning;
                rbtManualBasePoint.Enabled = !bDisableManualPositioning;
                rbtManualOrigin.Enabled = !bDisableManualPositioning;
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
            : base()
        {
            bool bSucceeded = false;
            try
            {
                CultureInfo objCurCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
                System.Threading.Thread.CurrentThread.CurrentUICulture = (CultureInfo)DocStorage.Instance.PWCulture;
                InitializeComponent();
                System.Threading.Thread.CurrentThread.CurrentUICulture = objCurCulture;

                m_wsState = WorkSetState.PW_RVT_ATTACH_WORKSET_ALL;
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_CENTER_TO_CENTER;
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
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        [HandleProcessCorruptedStateExceptionsAttribute()]
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    if (components != null)
                        components.Dispose();
                }
                finally
                {
                    base.Dispose(disposing);
                }
            }
            else
            {
                base.Dispose(disposing);
            }
        }

        // Required by the Windows Form Designer
        private System.ComponentModel.Container components = null;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOpen;
        private System.Windows.Forms.TextBox txtFileName;
        private System.Windows.Forms.Label lblSelectFile;
        private System.Windows.Forms.GroupBox grpPositioning;
        private System.Windows.Forms.GroupBox gpbWorkSet;
        private System.Windows.Forms.RadioButton rbtAll;
        private System.Windows.Forms.RadioButton rbtSpecify;
        private System.Windows.Forms.RadioButton rbtManualCenter;
        private System.Windows.Forms.RadioButton rbtManualBasePoint;
        private System.Windows.Forms.RadioButton rbtManualOrigin;
        private System.Windows.Forms.RadioButton rbtAutoOriginToOrigin;
        private System.Windows.Forms.RadioButton rbtAutoBySharedCoordinates;
        private System.Windows.Forms.RadioButton rbtAutoCenterToCenter;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitAttachOptionDLG));
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.btnOpen = new System.Windows.Forms.Button();
            this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.lblSelectFile = new System.Windows.Forms.Label();
            this.grpPositioning = new System.Windows.Forms.GroupBox();
            this.rbtManualCenter = new System.Windows.Forms.RadioButton();
            this.rbtManualCenter.CheckedChanged += new System.EventHandler(this.rbtManualCenter_CheckedChanged);
            this.rbtManualBasePoint = new System.Windows.Forms.RadioButton();
            this.rbtManualBasePoint.CheckedChanged += new System.EventHandler(this.rbtManualBasePoint_CheckedChanged);
            this.rbtManualOrigin = new System.Windows.Forms.RadioButton();
            this.rbtManualOrigin.CheckedChanged += new System.EventHandler(this.rbtManualOrigin_CheckedChanged);
            this.rbtAutoOriginToOrigin = new System.Windows.Forms.RadioButton();
            this.rbtAutoOriginToOrigin.CheckedChanged += new System.EventHandler(this.rbtAutoOriginToOrigin_CheckedChanged);
            this.rbtAutoBySharedCoordinates = new System.Windows.Forms.RadioButton();
            this.rbtAutoBySharedCoordinates.CheckedChanged += new System.EventHandler(this.rbtAutoBySharedCoordinates_CheckedChanged);
            this.rbtAutoCenterToCenter = new System.Windows.Forms.RadioButton();
            this.rbtAutoCenterToCenter.CheckedChanged += new System.EventHandler(this.rbtAutoCenterToCenter_CheckedChanged);
            this.gpbWorkSet = new System.Windows.Forms.GroupBox();
            this.rbtAll = new System.Windows.Forms.RadioButton();
            this.rbtAll.CheckedChanged += new System.EventHandler(this.rbtAll_CheckedChanged);
            this.rbtSpecify = new System.Windows.Forms.RadioButton();
            this.rbtSpecify.CheckedChanged += new System.EventHandler(this.rbtSpecify_CheckedChanged);
            this.Load += new System.EventHandler(this.RevitAttachOptionDLG_Load);
            this.grpPositioning.SuspendLayout();
            this.gpbWorkSet.SuspendLayout();
            this.SuspendLayout();

            //btnCancel
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;

            //btnOpen
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;

            //txtFileName
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;

            //lblSelectFile
            resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
            this.lblSelectFile.Name = "lblSelectFile";

            //grpPositioning
            this.grpPositioning.Controls.Add(this.rbtManualCenter);
            this.grpPositioning.Controls.Add(this.rbtManualBasePoint);
            this.grpPositioning.Controls.Add(this.rbtManualOrigin);
            this.grpPositioning.Controls.Add(this.rbtAutoOriginToOrigin);
            this.grpPositioning.Controls.Add(this.rbtAutoBySharedCoordinates);
            this.grpPositioning.Controls.Add(this.rbtAutoCenterToCenter);
            resources.ApplyResources(this.grpPositioning, "grpPositioning");
            this.grpPositioning.Name = "grpPositioning";
            this.grpPositioning.TabStop = false;

            //rbtManualCenter
            resources.ApplyResources(this.rbtManualCenter, "rbtManualCenter");
            this.rbtManualCenter.Name = "rbtManualCenter";
            this.rbtManualCenter.UseVisualStyleBackColor = true;

            //rbtManualBasePoint
            resources.ApplyResources(this.rbtManualBasePoint, "rbtManualBasePoint");
            this.rbtManualBasePoint.Name = "rbtManualBasePoint";
            this.rbtManualBasePoint.UseVisualStyleBackColor = true;

            //rbtManualOrigin
            resources.ApplyResources(this.rbtManualOrigin, "rbtManualOrigin");
            this.rbtManualOrigin.Name = "rbtManualOrigin";
            this.rbtManualOrigin.UseVisualStyleBackColor = true;

            //rbtAutoOriginToOrigin
            resources.ApplyResources(this.rbtAutoOriginToOrigin, "rbtAutoOriginToOrigin");
            this.rbtAutoOriginToOrigin.Name = "rbtAutoOriginToOrigin";
            this.rbtAutoOriginToOrigin.UseVisualStyleBackColor = true;

            //rbtAutoBySharedCoordinates
            resources.ApplyResources(this.rbtAutoBySharedCoordinates, "rbtAutoBySharedCoordinates");
            this.rbtAutoBySharedCoordinates.Name = "rbtAutoBySharedCoordinates";
            this.rbtAutoBySharedCoordinates.UseVisualStyleBackColor = true;

            //rbtAutoCenterToCenter
            resources.ApplyResources(this.rbtAutoCenterToCenter, "rbtAutoCenterToCenter");
            this.rbtAutoCenterToCenter.Checked = true;
            this.rbtAutoCenterToCenter.Name = "rbtAutoCenterToCenter";
            this.rbtAutoCenterToCenter.TabStop = true;
            this.rbtAutoCenterToCenter.UseVisualStyleBackColor = true;

            //gpbWorkSet
            this.gpbWorkSet.Controls.Add(this.rbtAll);
            this.gpbWorkSet.Controls.Add(this.rbtSpecify);
            resources.ApplyResources(this.gpbWorkSet, "gpbWorkSet");
            this.gpbWorkSet.Name = "gpbWorkSet";
            this.gpbWorkSet.TabStop = false;

            //rbtAll
            resources.ApplyResources(this.rbtAll, "rbtAll");
            this.rbtAll.Checked = true;
            this.rbtAll.Name = "rbtAll";
            this.rbtAll.TabStop = true;
            this.rbtAll.UseVisualStyleBackColor = true;

            //rbtSpecify
            resources.ApplyResources(this.rbtSpecify, "rbtSpecify");
            this.rbtSpecify.Name = "rbtSpecify";
            this.rbtSpecify.UseVisualStyleBackColor = true;

            //RevitAttachOptionDLG
            this.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.gpbWorkSet);
            this.Controls.Add(this.grpPositioning);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblSelectFile);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RevitAttachOptionDLG";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.grpPositioning.ResumeLayout(false);
            this.grpPositioning.PerformLayout();
            this.gpbWorkSet.ResumeLayout(false);
            this.gpbWorkSet.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
