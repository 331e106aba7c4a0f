/*
 * A modal Windows Forms dialog for exporting to a data-source folder: it shows a base file name, a
 * list of CAD formats and a check box for views on sheets. It reports which of three buttons
 * closed it. ShowExportDialog stores the folder ID, fills and preselects the format list and shows
 * the dialog; the getters then read the choices. The status starts as Cancel, so closing the
 * dialog without a button counts as a cancel.
 */
using System;
using System.Windows.Forms;
using DS;

namespace PWRevitIntegr
{
    public class RevitExportOptions : Form
    {
        private Button btnCancel;
        private Button btnOpen;
        private TextBox txtFileName;
        private Label lblSelectFile;
        private CheckBox chbXrefViewsOnSheets;
        private ComboBox cmbFormats;
        private string m_sSelectedFolderID;
        private ErrStatus m_ErrStatus;
        private Label lblFormat;
        private Button btnExportToDisk;
        private System.ComponentModel.Container components;

        /// <summary>
        /// The UI culture is switched to the plugin culture only while InitializeComponent loads
        /// the localized resources; if construction throws, the partly built form is disposed.
        /// </summary>
        public RevitExportOptions()
        {
            bool bSucceeded = false;
            try
            {
                System.Globalization.CultureInfo preservedCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
                System.Threading.Thread.CurrentThread.CurrentUICulture = DS.DocStorage.Instance.PWCulture;

                this.InitializeComponent();

                System.Threading.Thread.CurrentThread.CurrentUICulture = preservedCulture;

                this.m_ErrStatus = DS.ErrStatus.Cancel;
                this.m_sSelectedFolderID = "";

                bSucceeded = true;
            }
            finally
            {
                if (!bSucceeded)
                    base.Dispose(true);
            }
        }

        private void DisposeComponents()
        {
            System.ComponentModel.IContainer container = this.components;
            if (container != null)
                container.Dispose();
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitExportOptions));
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOpen = new System.Windows.Forms.Button();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.lblSelectFile = new System.Windows.Forms.Label();
            this.chbXrefViewsOnSheets = new System.Windows.Forms.CheckBox();
            this.cmbFormats = new System.Windows.Forms.ComboBox();
            this.lblFormat = new System.Windows.Forms.Label();
            this.btnExportToDisk = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOpen
            // 
            resources.ApplyResources(this.btnOpen, "btnOpen");
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.UseVisualStyleBackColor = true;
            this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
            // 
            // txtFileName
            // 
            this.txtFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtFileName, "txtFileName");
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.ReadOnly = true;
            // 
            // lblSelectFile
            // 
            resources.ApplyResources(this.lblSelectFile, "lblSelectFile");
            this.lblSelectFile.Name = "lblSelectFile";
            // 
            // chbXrefViewsOnSheets
            // 
            resources.ApplyResources(this.chbXrefViewsOnSheets, "chbXrefViewsOnSheets");
            this.chbXrefViewsOnSheets.Name = "chbXrefViewsOnSheets";
            this.chbXrefViewsOnSheets.UseVisualStyleBackColor = true;
            // 
            // cmbFormats
            // 
            this.cmbFormats.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbFormats.FormattingEnabled = true;
            resources.ApplyResources(this.cmbFormats, "cmbFormats");
            this.cmbFormats.Name = "cmbFormats";
            // 
            // lblFormat
            // 
            resources.ApplyResources(this.lblFormat, "lblFormat");
            this.lblFormat.Name = "lblFormat";
            // 
            // btnExportToDisk
            // 
            this.btnExportToDisk.Cursor = System.Windows.Forms.Cursors.Default;
            resources.ApplyResources(this.btnExportToDisk, "btnExportToDisk");
            this.btnExportToDisk.Name = "btnExportToDisk";
            this.btnExportToDisk.UseVisualStyleBackColor = true;
            this.btnExportToDisk.Click += new System.EventHandler(this.btnExportToDisk_Click);
            // 
            // RevitExportOptions
            // 
            this.AcceptButton = this.btnOpen;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ControlBox = false;
            this.Controls.Add(this.btnExportToDisk);
            this.Controls.Add(this.lblFormat);
            this.Controls.Add(this.cmbFormats);
            this.Controls.Add(this.chbXrefViewsOnSheets);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblSelectFile);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RevitExportOptions";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #region Event Handling

        private void btnOpen_Click(object sender, EventArgs e)
        {
            this.m_ErrStatus = DS.ErrStatus.OK;
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.m_ErrStatus = DS.ErrStatus.Cancel;
            this.Close();
        }

        /// <summary>
        /// A third outcome, distinct from OK and Cancel, that tells the caller the user chose to
        /// export to disk instead.
        /// </summary>
        private void btnExportToDisk_Click(object sender, EventArgs e)
        {
            this.m_ErrStatus = DS.ErrStatus.OpenFromDisk;
            this.Close();
        }
        #endregion

        #region Getters
        public bool IsXrefViewsOnSheets()
        {
            return this.chbXrefViewsOnSheets.Checked;
        }

        /// <summary>
        /// The index follows the DWG, DXF, DGN, SAT order added in ShowExportDialog.
        /// </summary>
        public int FormatIndex()
        {
            return this.cmbFormats.SelectedIndex;
        }

        public string GetBaseFileName()
        {
            return this.txtFileName.Text;
        }

        public string GetSelectedFolderID()
        {
            return this.m_sSelectedFolderID;
        }
        #endregion

        //Shows the dialog for an export to the data source folder: the base file name, the CAD formats with the
        //command's own selected
        public ErrStatus ShowExportDialog(string sFolderID, string sBaseFileName, ExportType etType)
        {
            this.m_sSelectedFolderID = sFolderID;
            this.txtFileName.Text = sBaseFileName;
            // The preselected index is the numeric value of etType, so DXF selects index 1 only if
            // its enum value is 1; ExportType's first four values must follow this item order.
            this.cmbFormats.Items.AddRange(new object[] { ExportType.DWG, ExportType.DXF, ExportType.DGN, ExportType.SAT });
            this.cmbFormats.SelectedIndex = (int)etType;
            ShowDialog(RevitPlugin.Instance.GetAppWindow());
            return this.m_ErrStatus;
        }

        /// <summary>
        /// Disposes the designer container, then always disposes the base form through the finally
        /// block.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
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
                base.Dispose(false);
        }
    }
}
