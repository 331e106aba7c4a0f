using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using DocumentStorage;

namespace PWRevitIntegr
{
    public partial class RevitLoadFamilyGRP : System.Windows.Forms.Form
    {
        public RevitLoadFamilyGRP()
        {
            bool bSucceeded = false;
            try
            {
                CultureInfo objCurCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
                System.Threading.Thread.CurrentThread.CurrentUICulture = (CultureInfo)DocStorage.Instance.PWCulture;
                InitializeComponent();
                System.Threading.Thread.CurrentThread.CurrentUICulture = objCurCulture;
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
        private System.Windows.Forms.CheckBox chbInclAttDetails;
        private System.Windows.Forms.CheckBox chbInclLevels;
        private System.Windows.Forms.CheckBox chbInclGrids;
        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitLoadFamilyGRP));
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.btnOpen = new System.Windows.Forms.Button();
            this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.lblSelectFile = new System.Windows.Forms.Label();
            this.chbInclAttDetails = new System.Windows.Forms.CheckBox();
            this.chbInclLevels = new System.Windows.Forms.CheckBox();
            this.chbInclGrids = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            //
            //btnCancel
            //
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            //
            //btnOpen
            //
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;
            //
            //txtFileName
            //
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            //
            //lblSelectFile
            //
            resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
            this.lblSelectFile.Name = "lblSelectFile";
            //
            //chbInclAttDetails
            //
            resources.ApplyResources(this.chbInclAttDetails, "chbInclAttDetails");
            this.chbInclAttDetails.Name = "chbInclAttDetails";
            this.chbInclAttDetails.UseVisualStyleBackColor = true;
            //
            //chbInclLevels
            //
            resources.ApplyResources(this.chbInclLevels, "chbInclLevels");
            this.chbInclLevels.Name = "chbInclLevels";
            this.chbInclLevels.UseVisualStyleBackColor = true;
            //
            //chbInclGrids
            //
            resources.ApplyResources(this.chbInclGrids, "chbInclGrids");
            this.chbInclGrids.Name = "chbInclGrids";
            this.chbInclGrids.UseVisualStyleBackColor = true;
            //
            //RevitLoadFamilyGRP
            //
            this.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.chbInclGrids);
            this.Controls.Add(this.chbInclLevels);
            this.Controls.Add(this.chbInclAttDetails);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblSelectFile);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RevitLoadFamilyGRP";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
