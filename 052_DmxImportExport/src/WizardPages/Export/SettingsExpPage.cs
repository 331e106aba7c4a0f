/*
 * Collects the export target path and two export options, loading them from the wizard's
 * ExportProcessor when the page is shown and writing them back only after MoveNext accepts the
 * path. The Browse handler is the exception: it pushes the chosen path into the processor at once.
 * Next stays disabled while the trimmed path is empty, and three places keep this in step: the
 * Browse handler, the text-changed handler and OnShow. Cancel asks for confirmation only once the
 * processor reports that data has been collected.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using System.Text;

using DevComponents.DotNetBar;

#endregion

namespace DmxImportExport.WizardPages.Export
{
	/// <summary>
	/// Summary description for SettingsExpPage.
	/// </summary>
	public class SettingsExpPage : WizardGenericPage
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox grpFilePath;
		private ButtonX btnBrowse;
		/// <summary>
		/// The designer caps input at 255 characters and wires TextChanged to OnFilePathChanged.
		/// </summary>
		private System.Windows.Forms.TextBox m_textBoxFileName;
		private System.Windows.Forms.GroupBox grpSettings;
		private System.Windows.Forms.CheckBox chkExportDocs;
		private System.Windows.Forms.CheckBox chkExportRelated;

		#region Constructor(s)

		//////////////////////////////////////////////////////////////////////
		//
		public SettingsExpPage(WizardForm wizardForm) : base(wizardForm)
		{
			// Builds the controls and hooks up the Browse click and path TextChanged handlers.
			InitializeComponent();
		}

		#endregion

		#region Override(s)

		//////////////////////////////////////////////////////////////////////
		//
		private void btnBrowse_Click(object sender, EventArgs e)
		{
			// The buffer is seeded with the current path, and its capacity of 1024 matches the
			// length passed to the dialog call; what it holds afterwards becomes the new path.
			StringBuilder strName = new StringBuilder(m_textBoxFileName.Text, 1024);

			ImportExport.aaApi_FileDlg( System.IntPtr.Zero, false,
										m_wizardForm.LocalizedResourceManager.GetLocalizedString("ExportFileSelectString"),
											"xdmx",
											strName,
											1024,
											2,
											"ExportedDMX (*.xdmx)|*.xdmx" +
											"| All Files (*.*)|*.*||");

			// Setting Text also raises TextChanged, so OnFilePathChanged runs before the lines
			// below.
			m_textBoxFileName.Text = strName.ToString();
			
			((ExportProcessor)m_wizardForm.Processor).m_strTargetFilename = m_textBoxFileName.Text;

			// Disable Next button, if nothing in the text box.
			m_wizardForm.btnNext.Enabled = (0 == m_textBoxFileName.Text.Trim().Length ? false : true);
		}
		
		//////////////////////////////////////////////////////////////////////
		//
		public override void OnShow()
		{
			// Indicate the page was seen
			m_visited = true;

			// Defaults
			m_textBoxFileName.Text = ((ExportProcessor)m_wizardForm.Processor).m_strTargetFilename;
			// These processor values override the designer's default of both boxes checked.
			chkExportRelated.Checked = ((ExportProcessor)m_wizardForm.Processor).AppendMapList;
			chkExportDocs.Checked = ((ExportProcessor)m_wizardForm.Processor).ExportDocuments;

			// Set banner
			m_wizardForm.SetBannerText("lblDefineTheExportSettings", "lblSettingsDetails");

			//	Next
			m_wizardForm.btnNext.Text = m_wizardForm.LocalizedResourceManager.GetLocalizedString( "lblNext" );

			// Previous and Cancel
			m_wizardForm.btnPrew.Enabled = true;
			m_wizardForm.btnCancel.Enabled = true;

			// Check for emptyness
			m_wizardForm.btnNext.Enabled = (0 == m_textBoxFileName.Text.Trim().Length ? false : true);	
		}

		//////////////////////////////////////////////////////////////////////
		//
		public override bool MoveNext()
		{
			// Each check below runs only while bRetVal is still true, so the first failure decides
			// the outcome.
			bool bRetVal = true;

			// Check if directory is valid and if it has write permissions
			FileInfo oInfo = null;

			try
			{
				// FileInfo throws for an empty path or illegal characters. A bare name such as
				// "out.xdmx" resolves against the current directory, so DirectoryName is that
				// directory.
				oInfo   = new FileInfo(m_textBoxFileName.Text.Trim());
			}
			catch (Exception)
			{
				bRetVal = false;
			}

			if(null == oInfo)
				bRetVal = false;

			// A root path such as "C:\" has a null DirectoryName, which Directory.Exists reports
			// as false.
			if(bRetVal && false == Directory.Exists(oInfo.DirectoryName))
				bRetVal = false;

			// Check if the file already exists
			FileStream fsTmp = null;
			// For a file that does not exist yet, write access is tested by creating it and then
			// deleting it. A path that already exists skips this probe and passes if its directory
			// exists.
			if(bRetVal && false == File.Exists(m_textBoxFileName.Text.Trim()))		
			{
				// Attempt to create the file
				try
				{
					fsTmp = File.Create(m_textBoxFileName.Text.Trim());
				}
				catch ( Exception )
				{
					bRetVal = false;

				}
  
				// Cleanup - Close off file and delete it.
				if(null != fsTmp)
				{
					fsTmp.Close();
					File.Delete(m_textBoxFileName.Text.Trim());
				}
                else
                {
                    // No stream means creation failed.
                    bRetVal = false;
                }
			}

			if(false == bRetVal)
			{
				// Show Error message
				MessageBox.Show( m_wizardForm.LocalizedResourceManager.GetLocalizedString("msgInvalidFilePath"),
									m_wizardForm.WizardTitle, 
									MessageBoxButtons.OK, 
									MessageBoxIcon.Hand );

				// Disable Next button, if nothing in the text box.
				m_wizardForm.btnNext.Enabled = false; 							
				// Returning false keeps the wizard on this page with Next disabled until the path
				// is edited.
				return false;	
			}

			((ExportProcessor)m_wizardForm.Processor).m_strTargetFilename = m_textBoxFileName.Text.Trim();
			((ExportProcessor)m_wizardForm.Processor).AppendMapList = chkExportRelated.Checked;
			((ExportProcessor)m_wizardForm.Processor).ExportDocuments	= chkExportDocs.Checked;
			// Trimmed path and checkbox states reach the processor only on this success path.
			return true;
		}

		//////////////////////////////////////////////////////////////////////
		//
		private void OnFilePathChanged(object sender, EventArgs e)
		{			
			// Disable Next button, if nothing in the text box.
			m_wizardForm.btnNext.Enabled = (0 == m_textBoxFileName.Text.Trim().Length ? false : true); 
		}
		
		//////////////////////////////////////////////////////////////////////
		//
		public override bool OnCancelClick()
		{
			// Nothing to abort if no data has been collected
			if( false == ((ExportProcessor)m_wizardForm.Processor).DataIsCollected )
				return true;

			// Otherwise, if wizad has been started, ask user if he wants to abort the operation
			DialogResult iRet = MessageBox.Show( m_wizardForm.LocalizedResourceManager.GetLocalizedString("msgAbortQuestion"),
				m_wizardForm.WizardTitle, MessageBoxButtons.YesNo );

			// Returning false keeps the wizard open; returning true lets the cancel proceed.
			if( DialogResult.No == iRet )
				return false;

			// If yes Close the Wizard
			return true;
		}
		
		//////////////////////////////////////////////////////////////////////
		//
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		//////////////////////////////////////////////////////////////////////
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.grpFilePath = new System.Windows.Forms.GroupBox();
			this.btnBrowse = new ButtonX();
			this.m_textBoxFileName = new System.Windows.Forms.TextBox();
			this.grpSettings = new System.Windows.Forms.GroupBox();
			this.chkExportDocs = new System.Windows.Forms.CheckBox();
			this.chkExportRelated = new System.Windows.Forms.CheckBox();
			this.grpFilePath.SuspendLayout();
			this.grpSettings.SuspendLayout();
			this.SuspendLayout();
			// 
			// grpFilePath
			// 
			this.grpFilePath.Controls.Add( this.btnBrowse );
			this.grpFilePath.Controls.Add( this.m_textBoxFileName );
			this.grpFilePath.Dock = System.Windows.Forms.DockStyle.Top;
			this.grpFilePath.Location = new System.Drawing.Point( 8, 8 );
			this.grpFilePath.Margin = new System.Windows.Forms.Padding( 4 );
			this.grpFilePath.Name = "grpFilePath";
			this.grpFilePath.Size = new System.Drawing.Size( 334, 49 );
			this.grpFilePath.TabIndex = 1;
			this.grpFilePath.TabStop = false;
			this.grpFilePath.Text = "lblExport_Path";
			// 
			// btnBrowse
			// 
			this.btnBrowse.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnBrowse.Anchor = ( (System.Windows.Forms.AnchorStyles)( ( System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right ) ) );
            this.btnBrowse.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnBrowse.Location = new System.Drawing.Point( 256, 17 );
			this.btnBrowse.Name = "btnBrowse";
			this.btnBrowse.Size = new System.Drawing.Size( 66, 23 );
			this.btnBrowse.TabIndex = 2;
			this.btnBrowse.Text = "lblBrowse";
			this.btnBrowse.Click += new System.EventHandler( this.btnBrowse_Click );
			// 
			// m_textBoxFileName
			// 
			this.m_textBoxFileName.Anchor = ( (System.Windows.Forms.AnchorStyles)( ( ( System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left )
						| System.Windows.Forms.AnchorStyles.Right ) ) );
			this.m_textBoxFileName.Location = new System.Drawing.Point( 6, 19 );
			this.m_textBoxFileName.MaxLength = 255;
			this.m_textBoxFileName.Name = "m_textBoxFileName";
			this.m_textBoxFileName.Size = new System.Drawing.Size( 244, 20 );
			this.m_textBoxFileName.TabIndex = 1;
			this.m_textBoxFileName.TextChanged += new System.EventHandler( this.OnFilePathChanged );
			// 
			// grpSettings
			// 
			this.grpSettings.Controls.Add( this.chkExportDocs );
			this.grpSettings.Controls.Add( this.chkExportRelated );
			this.grpSettings.Dock = System.Windows.Forms.DockStyle.Fill;
			this.grpSettings.Location = new System.Drawing.Point( 8, 57 );
			this.grpSettings.Margin = new System.Windows.Forms.Padding( 4 );
			this.grpSettings.Name = "grpSettings";
			this.grpSettings.Padding = new System.Windows.Forms.Padding( 8 );
			this.grpSettings.Size = new System.Drawing.Size( 334, 322 );
			this.grpSettings.TabIndex = 2;
			this.grpSettings.TabStop = false;
			this.grpSettings.Text = "lblSettings";
			// 
			// chkExportDocs
			// 
			this.chkExportDocs.AutoSize = true;
			this.chkExportDocs.Checked = true;
			this.chkExportDocs.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkExportDocs.Dock = System.Windows.Forms.DockStyle.Top;
			this.chkExportDocs.Location = new System.Drawing.Point( 8, 46 );
			this.chkExportDocs.Name = "chkExportDocs";
			this.chkExportDocs.Padding = new System.Windows.Forms.Padding( 4 );
			this.chkExportDocs.Size = new System.Drawing.Size( 318, 25 );
			this.chkExportDocs.TabIndex = 1;
			this.chkExportDocs.Text = "lblExportLinkedDocuments";
			this.chkExportDocs.UseVisualStyleBackColor = true;
			// 
			// chkExportRelated
			// 
			this.chkExportRelated.AutoSize = true;
			this.chkExportRelated.Checked = true;
			this.chkExportRelated.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkExportRelated.Dock = System.Windows.Forms.DockStyle.Top;
			this.chkExportRelated.Location = new System.Drawing.Point( 8, 21 );
			this.chkExportRelated.Name = "chkExportRelated";
			this.chkExportRelated.Padding = new System.Windows.Forms.Padding( 4 );
			this.chkExportRelated.Size = new System.Drawing.Size( 318, 25 );
			this.chkExportRelated.TabIndex = 0;
			this.chkExportRelated.Text = "lblExportRelatedDependencyMaps";
			this.chkExportRelated.UseVisualStyleBackColor = true;
			// 
			// SettingsExpPage
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add( this.grpSettings );
			this.Controls.Add( this.grpFilePath );
			this.Name = "SettingsExpPage";
			this.Padding = new System.Windows.Forms.Padding( 8 );
			this.Size = new System.Drawing.Size( 350, 387 );
			this.grpFilePath.ResumeLayout( false );
			this.grpFilePath.PerformLayout();
			this.grpSettings.ResumeLayout( false );
			this.grpSettings.PerformLayout();
			this.ResumeLayout( false );

		}
		#endregion

        #endregion Component Designer generated code	
	}
}
