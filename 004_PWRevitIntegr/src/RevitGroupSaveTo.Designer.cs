namespace PWRevitIntegr
{
    partial class RevitGroupSaveTo
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitGroupSaveTo));
            this.components = new System.ComponentModel.Container();
            this.btnSaveToDisk = new System.Windows.Forms.Button();
            this.lblGroups = new System.Windows.Forms.Label();
            this.cmbGroupToSave = new System.Windows.Forms.ComboBox();
            this.chbIncAttachedDet = new System.Windows.Forms.CheckBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnSave = new System.Windows.Forms.Button();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.lblFileName = new System.Windows.Forms.Label();
            this.txtFolder = new System.Windows.Forms.TextBox();
            this.lblFolder = new System.Windows.Forms.Label();
            this.btnFolder = new System.Windows.Forms.Button();
            this.SuspendLayout();
            //
            // btnSaveToDisk
            //
            this.btnSaveToDisk.Cursor = System.Windows.Forms.Cursors.Default;
            resources.ApplyResources(this.btnSaveToDisk, "btnSaveToDisk");
            this.btnSaveToDisk.Name = "btnSaveToDisk";
            this.btnSaveToDisk.UseVisualStyleBackColor = true;
            this.btnSaveToDisk.Click += new System.EventHandler(this.btnSaveToDisk_Click);
            //
            // lblGroups
            //
            resources.ApplyResources(this.lblGroups, "lblGroups");
            this.lblGroups.Name = "lblGroups";
            //
            // cmbGroupToSave
            //
            this.cmbGroupToSave.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbGroupToSave.FormattingEnabled = true;
            resources.ApplyResources(this.cmbGroupToSave, "cmbGroupToSave");
            this.cmbGroupToSave.Name = "cmbGroupToSave";
            this.cmbGroupToSave.SelectedIndexChanged += new System.EventHandler(this.cmbGroupToSave_SelectedIndexChanged);
            //
            // chbIncAttachedDet
            //
            resources.ApplyResources(this.chbIncAttachedDet, "chbIncAttachedDet");
            this.chbIncAttachedDet.Checked = true;
            this.chbIncAttachedDet.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chbIncAttachedDet.Name = "chbIncAttachedDet";
            this.chbIncAttachedDet.UseVisualStyleBackColor = true;
            //
            // btnCancel
            //
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            //
            // btnSave
            //
            resources.ApplyResources(this.btnSave, "btnSave");
            this.btnSave.Name = "btnSave";
            this.btnSave.UseVisualStyleBackColor = true;
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            //
            // txtFileName
            //
            this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            //
            // lblFileName
            //
            resources.ApplyResources(this.lblFileName, "lblFileName");
            this.lblFileName.Name = "lblFileName";
            //
            // txtFolder
            //
            this.txtFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtFolder, "txtFolder");
            this.txtFolder.Name = "txtFolder";
            this.txtFolder.ReadOnly = true;
            //
            // lblFolder
            //
            resources.ApplyResources(this.lblFolder, "lblFolder");
            this.lblFolder.Name = "lblFolder";
            //
            // btnFolder
            //
            resources.ApplyResources(this.btnFolder, "btnFolder");
            this.btnFolder.Name = "btnFolder";
            this.btnFolder.UseVisualStyleBackColor = true;
            this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
            //
            // RevitGroupSaveTo
            //
            this.AcceptButton = this.btnSave;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.btnFolder);
            this.Controls.Add(this.txtFolder);
            this.Controls.Add(this.lblFolder);
            this.Controls.Add(this.btnSaveToDisk);
            this.Controls.Add(this.lblGroups);
            this.Controls.Add(this.cmbGroupToSave);
            this.Controls.Add(this.chbIncAttachedDet);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnSave);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblFileName);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "RevitGroupSaveTo";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Button btnSaveToDisk;
        private System.Windows.Forms.Label lblGroups;
        private System.Windows.Forms.ComboBox cmbGroupToSave;
        private System.Windows.Forms.CheckBox chbIncAttachedDet;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnSave;
        private System.Windows.Forms.TextBox txtFileName;
        private System.Windows.Forms.Label lblFileName;
        private DocumentStorage.ErrStatus m_ErrStatus;
        private uint m_iFormatIndex;
        private System.Windows.Forms.TextBox txtFolder;
        private System.Windows.Forms.Label lblFolder;
        private System.Windows.Forms.Button btnFolder;
        private string m_sSelectedFolderID;
        private bool m_bAllowSaveAll;
        private bool m_bSaveGroup;
        private int m_lPreviousSelectedIndex;
        private string m_sFileExt;
    }
}
