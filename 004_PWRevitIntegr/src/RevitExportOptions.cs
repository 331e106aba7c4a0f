/*
 * Shows export options and sets a status according to which of three buttons closed the form: Open
 * gives Ok, Export to disk gives OkWithWarning and Cancel gives Cancel. Cancel is also the status
 * before any button is pressed. The getters read the format index, the views-on-sheets flag and
 * the file name straight from the controls. A form closed after ShowDialog is hidden rather than
 * disposed, so these controls can still be read once the modal run ends.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace PWRevitIntegr
{
	/// <summary>
	/// Summary description for RevitExportOptions.
	/// </summary>
	public class RevitExportOptions : System.Windows.Forms.Form
	{	
        	private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnOpen;
		private System.Windows.Forms.TextBox txtFileName;
		private System.Windows.Forms.Label lblSelectFile;
		private System.Windows.Forms.CheckBox chbXrefViewsOnSheets;
		private System.Windows.Forms.ComboBox cmbFormats;

		private string m_sSelectedFolderID;
		private DocumentStorage.ErrStatus m_ErrStatus;
		private System.Windows.Forms.Label lblFormat;
		private System.Windows.Forms.Button btnExportToDisk;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public RevitExportOptions()
		{
			try
			{
				System.Globalization.CultureInfo theCurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
				System.Threading.Thread.CurrentThread.CurrentUICulture = (System.Globalization.CultureInfo)DocumentStorage.DocStorage.Instance.PWCulture;
				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();
				System.Threading.Thread.CurrentThread.CurrentUICulture = theCurrentCulture;
				// Cancel is the default, so closing the form without Open or Export to disk leaves
				// the status as Cancel.
				m_ErrStatus = DocumentStorage.ErrStatus.Cancel;
				m_sSelectedFolderID = "";
			}
			catch
			{
				Dispose(true);
				throw;
			}
		}
		
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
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
		#endregion

		private void btnOpen_Click(object sender, System.EventArgs e)
		{
			m_ErrStatus = DocumentStorage.ErrStatus.Ok;
			Close();
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			m_ErrStatus = DocumentStorage.ErrStatus.Cancel;
			Close();
		}

		/// <summary>
		/// OkWithWarning marks an export to disk as distinct from the plain Open path, which
		/// reports Ok.
		/// </summary>
		private void btnExportToDisk_Click(object sender, System.EventArgs e)
		{
			m_ErrStatus = DocumentStorage.ErrStatus.OkWithWarning;
			Close();
		}

		public Boolean IsXrefViewsOnSheets()
		{
			return chbXrefViewsOnSheets.Checked;
		}

		/// <summary>
		/// Returns -1 when no format is selected, which includes the case where the combo has no
		/// items.
		/// </summary>
		public int FormatIndex()
		{
			return cmbFormats.SelectedIndex;
		}

		public string GetBaseFileName()
		{
			return txtFileName.Text;
		}

		public string GetSelectedFolderID()
		{
			return m_sSelectedFolderID;
		}
	}
}
