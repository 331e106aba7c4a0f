/*
 * Import settings page where the user picks a target project and an .xdmx file and chooses whether
 * to import linked documents. Both browse handlers and the file-name text box write straight into
 * the ImportProcessor's fields. Each change re-evaluates ValidateNextBtn, which enables Next only
 * when a path is set, a project is chosen and the file exists. OnShow refills the boxes from the
 * processor, so choices survive navigating away and back. MoveNext copies the checkbox into the
 * processor.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.ComponentModel;

namespace DmxImportExport.WizardPages.Import
{
    public class SettingsImpPage : WizardGenericPage
    {
        // Constructor
        public SettingsImpPage(WizardForm wizardForm)
            : base(wizardForm)
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// The button is disabled while the project dialog is open so it cannot be opened twice. A
        /// null result keeps the previously chosen project and its displayed text.
        /// </summary>
        private void btnBrowsePWProj_Click(object sender, EventArgs e)
        {
            btnBrowsePWProj.Enabled = false;
            // The dialog is preloaded with the currently chosen project, which may be null on
            // first use.
            DranoTo.KNDialogue knDialog = new DranoTo.KNDialogue();
            knDialog.Project = ((ImportProcessor)m_wizardForm.Processor).m_knProject;
            DranoTo.KNProject seletedProject = knDialog.GetProject(true);
            btnBrowsePWProj.Enabled = true;
            if (seletedProject != null)
            {
                ((ImportProcessor)m_wizardForm.Processor).m_knProject = seletedProject;
                m_textBoxPWProj.Text = m_wizardForm.Processor.KnSystem.Repository.GetProjectURL(((ImportProcessor)m_wizardForm.Processor).m_knProject);
            }
            m_wizardForm.btnNext.Enabled = ValidateNextBtn();
        }

        private void btnBrowseImportFile_Click(object sender, EventArgs e)
        {
            btnBrowseImportFile.Enabled = false;
            // The buffer starts with the current text, and its capacity of 1024 matches the size
            // passed to the dialog call.
            StringBuilder strFilePath = new StringBuilder(m_textBoxFileName.Text, 1024);
            int code = ImportExport.aaApi_FileDlg(System.IntPtr.Zero, true, m_wizardForm.LocalizedResourceManager.GetLocalizedString("ImportFileSelectString"),
                "xdmx", strFilePath, 1024, 0, "ExportedDMX (*.xdmx)|*.xdmx| All Files (*.*)|*.*||");
            btnBrowseImportFile.Enabled = true;
            // Any return code other than IDOK leaves both the text box and the processor path
            // unchanged.
            if (Convert.ToInt32(ImportExport.DialogReturnCodes.IDOK) != code)
                return;
            // Setting Text also raises TextChanged, whose handler stores the same trimmed path, so
            // the next line repeats that assignment.
            m_textBoxFileName.Text = strFilePath.ToString();
            ((ImportProcessor)m_wizardForm.Processor).m_filePath = m_textBoxFileName.Text.Trim();
            m_wizardForm.btnNext.Enabled = ValidateNextBtn();
        }
        public override bool MoveNext()
        {
            ((ImportProcessor)m_wizardForm.Processor).ImportDocuments = chkImportDocs.Checked;
            // The checkbox value is stored just before leaving the page, so toggling it has no
            // effect until Next is pressed.
            return base.MoveNext();
        }

        #region Wizard Page Methods
        public override void OnShow()
        {
            m_visited = true;
            // Assigning the saved path raises TextChanged, which writes it back trimmed and
            // re-validates.
            m_textBoxFileName.Text = ((ImportProcessor)m_wizardForm.Processor).m_filePath;
            if (((ImportProcessor)m_wizardForm.Processor).m_knProject != null)
            {
                m_textBoxPWProj.Text = m_wizardForm.Processor.KnSystem.Repository.GetProjectURL(((ImportProcessor)m_wizardForm.Processor).m_knProject);
            }
            else
            {
                m_textBoxPWProj.Text = "";
            }

            m_wizardForm.SetBannerText("lblDefineTheImportSettings",
                                    "lblImportSettingsDetails");

            m_wizardForm.btnNext.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblImport");
            m_wizardForm.btnPrew.Enabled = true;
            m_wizardForm.btnCancel.Enabled = true;
            // Validation also runs on entry, so a saved file that has since disappeared leaves
            // Next disabled.
            m_wizardForm.btnNext.Enabled = ValidateNextBtn();
        }

        #endregion Wizard Page Methods

        /// <summary>
        /// Every edit stores the trimmed text. Example: "  data.xdmx " is kept as "data.xdmx".
        /// </summary>
        private void OnFilePathChanged(object sender, System.EventArgs e)
        {
            ((ImportProcessor)m_wizardForm.Processor).m_filePath = m_textBoxFileName.Text.Trim();
            m_wizardForm.btnNext.Enabled = ValidateNextBtn();
        }

        /// <summary>
        /// The cheap checks run first, and the file-system check runs last. Any exception from
        /// File.Exists is treated as not valid, which keeps Next disabled.
        /// </summary>
        private bool ValidateNextBtn()
        {
            if (String.IsNullOrEmpty(((ImportProcessor)m_wizardForm.Processor).m_filePath))
            {
                return false;
            }
            if (((ImportProcessor)m_wizardForm.Processor).m_knProject == null)
            {
                return false;
            }
            try
            {
                if (!File.Exists(((ImportProcessor)m_wizardForm.Processor).m_filePath))
                {
                    return false;
                }
            }
            catch (System.Exception)
            {
                return false;
            }
            return true;
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.m_textBoxPWProj = new System.Windows.Forms.TextBox();
            this.grpPWPath = new System.Windows.Forms.GroupBox();
            this.btnBrowsePWProj = new DevComponents.DotNetBar.ButtonX();
            this.m_textBoxFileName = new System.Windows.Forms.TextBox();
            this.grpImpPath = new System.Windows.Forms.GroupBox();
            this.btnBrowseImportFile = new DevComponents.DotNetBar.ButtonX();
            this.chkImportDocs = new System.Windows.Forms.CheckBox();
            this.grpPWPath.SuspendLayout();
            this.grpImpPath.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_textBoxPWProj
            // 
            this.m_textBoxPWProj.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.m_textBoxPWProj.Location = new System.Drawing.Point(6, 19);
            this.m_textBoxPWProj.MaxLength = 255;
            this.m_textBoxPWProj.Name = "m_textBoxPWProj";
            this.m_textBoxPWProj.ReadOnly = true;
            this.m_textBoxPWProj.Size = new System.Drawing.Size(244, 20);
            this.m_textBoxPWProj.TabIndex = 1;
            // 
            // grpPWPath
            // 
            this.grpPWPath.Controls.Add(this.btnBrowsePWProj);
            this.grpPWPath.Controls.Add(this.m_textBoxPWProj);
            this.grpPWPath.Dock = System.Windows.Forms.DockStyle.Top;
            this.grpPWPath.Location = new System.Drawing.Point(8, 8);
            this.grpPWPath.Margin = new System.Windows.Forms.Padding(4);
            this.grpPWPath.Name = "grpPWPath";
            this.grpPWPath.Size = new System.Drawing.Size(334, 49);
            this.grpPWPath.TabIndex = 2;
            this.grpPWPath.TabStop = false;
            this.grpPWPath.Text = "lblProjectWiseProject";
            // 
            // btnBrowsePWProj
            // 
            this.btnBrowsePWProj.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnBrowsePWProj.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowsePWProj.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnBrowsePWProj.Location = new System.Drawing.Point(256, 17);
            this.btnBrowsePWProj.Name = "btnBrowsePWProj";
            this.btnBrowsePWProj.Size = new System.Drawing.Size(66, 23);
            this.btnBrowsePWProj.TabIndex = 2;
            this.btnBrowsePWProj.Text = "lblBrowse";
            this.btnBrowsePWProj.Click += new System.EventHandler(this.btnBrowsePWProj_Click);
            // 
            // m_textBoxFileName
            // 
            this.m_textBoxFileName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.m_textBoxFileName.Location = new System.Drawing.Point(6, 19);
            this.m_textBoxFileName.MaxLength = 255;
            this.m_textBoxFileName.Name = "m_textBoxFileName";
            this.m_textBoxFileName.Size = new System.Drawing.Size(244, 20);
            this.m_textBoxFileName.TabIndex = 1;
            this.m_textBoxFileName.TextChanged += new System.EventHandler(this.OnFilePathChanged);
            // 
            // grpImpPath
            // 
            this.grpImpPath.Controls.Add(this.btnBrowseImportFile);
            this.grpImpPath.Controls.Add(this.m_textBoxFileName);
            this.grpImpPath.Dock = System.Windows.Forms.DockStyle.Top;
            this.grpImpPath.Location = new System.Drawing.Point(8, 57);
            this.grpImpPath.Margin = new System.Windows.Forms.Padding(4);
            this.grpImpPath.Name = "grpImpPath";
            this.grpImpPath.Size = new System.Drawing.Size(334, 49);
            this.grpImpPath.TabIndex = 3;
            this.grpImpPath.TabStop = false;
            this.grpImpPath.Text = "lblImportFileLocation";
            // 
            // btnBrowseImportFile
            // 
            this.btnBrowseImportFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnBrowseImportFile.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowseImportFile.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnBrowseImportFile.Location = new System.Drawing.Point(256, 17);
            this.btnBrowseImportFile.Name = "btnBrowseImportFile";
            this.btnBrowseImportFile.Size = new System.Drawing.Size(66, 23);
            this.btnBrowseImportFile.TabIndex = 2;
            this.btnBrowseImportFile.Text = "lblBrowse2";
            this.btnBrowseImportFile.Click += new System.EventHandler(this.btnBrowseImportFile_Click);
            // 
            // chkImportDocs
            // 
            this.chkImportDocs.AutoSize = true;
            this.chkImportDocs.Checked = true;
            this.chkImportDocs.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkImportDocs.Dock = System.Windows.Forms.DockStyle.Top;
            this.chkImportDocs.Location = new System.Drawing.Point(8, 106);
            this.chkImportDocs.Margin = new System.Windows.Forms.Padding(4);
            this.chkImportDocs.Name = "chkImportDocs";
            this.chkImportDocs.Padding = new System.Windows.Forms.Padding(4, 8, 4, 4);
            this.chkImportDocs.Size = new System.Drawing.Size(334, 29);
            this.chkImportDocs.TabIndex = 4;
            this.chkImportDocs.Text = "lblImportLinkedDocuments";
            this.chkImportDocs.UseVisualStyleBackColor = true;
            // 
            // SettingsImpPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Transparent;
            this.Controls.Add(this.chkImportDocs);
            this.Controls.Add(this.grpImpPath);
            this.Controls.Add(this.grpPWPath);
            this.Name = "SettingsImpPage";
            this.Padding = new System.Windows.Forms.Padding(8);
            this.Size = new System.Drawing.Size(350, 387);
            this.grpPWPath.ResumeLayout(false);
            this.grpPWPath.PerformLayout();
            this.grpImpPath.ResumeLayout(false);
            this.grpImpPath.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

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
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.TextBox m_textBoxPWProj;
        private System.Windows.Forms.GroupBox grpPWPath;
        private DevComponents.DotNetBar.ButtonX btnBrowsePWProj;
        private System.Windows.Forms.TextBox m_textBoxFileName;
        private System.Windows.Forms.GroupBox grpImpPath;
        private DevComponents.DotNetBar.ButtonX btnBrowseImportFile;
        private System.Windows.Forms.CheckBox chkImportDocs;
        #endregion Private variables
    }
}
