/*
 * Serves as the base for the wizard's closing page. It shows a list box of progress lines and
 * holds state and localized text that subclasses fill and drive, as FinalExpPage does in its
 * constructor and run callbacks. The Save button starts disabled and, once enabled, writes every
 * list box line in order to a log file chosen through the file dialog.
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

namespace DmxImportExport.WizardPages
{
	/// <summary>
	/// Summary description for FinalPage.
	/// </summary>
	public class FinalPage : WizardGenericPage
	{
		/// <summary>
		/// Subclasses set m_jobDone when the run ends and m_cancelInProgress after an abort is
		/// confirmed, which makes later progress callbacks return early; m_errorCnt counts failed
		/// objects.
		/// </summary>
		protected bool			  m_jobDone;
		protected bool			  m_cancelInProgress;
		protected int			  m_errorCnt;

		// Variables for Text to be appearing on the page
		protected string		  m_strFormatOperation = "";
		/// <summary>
		/// Format strings whose {0} receives the current object's name.
		/// </summary>
		protected string		  m_strFormatOperationOK = "";
		protected string		  m_strFormatOperationError = "";

		protected string		  m_taskName = "";

		/// <summary>
		/// These hold resource keys passed to SetBannerText, not display text.
		/// </summary>
		protected string		  m_taskTitleProc = "";
		protected string		  m_taskDetailsProc = "";
		protected string		  m_taskTitleDone = "";
		protected string		  m_taskDetailsDone = "";

		private System.ComponentModel.IContainer components;
		protected System.Windows.Forms.GroupBox grpObjets;
		protected ButtonX btnSaveToFile;
		protected System.Windows.Forms.ListBox m_listBox;

		#region Constructor(s)

		//////////////////////////////////////////////////////////////////////
		//
		public FinalPage()
		{
			InitializeComponent();
		}

		//////////////////////////////////////////////////////////////////////
		//
		public FinalPage(WizardForm wizardForm) : base(wizardForm)
		{
			InitializeComponent();
		}

		#endregion

		#region Override(s)
		
		//////////////////////////////////////////////////////////////////////
		//
		private void btnSaveToFile_Click(object sender, EventArgs e)
		{
			StringBuilder strName = new StringBuilder("", 1024);
			
			int iRet = ImportExport.aaApi_FileDlg( System.IntPtr.Zero, false,
										m_wizardForm.LocalizedResourceManager.GetLocalizedString("lblSaveLogFile"),
											"log",
											strName,
											1024,
											2,
											"Log file (*.log)|*.log" +
											"| All Files (*.*)|*.*||");
			// Any result other than IDOK leaves the log unwritten.
			if(Convert.ToInt32(ImportExport.DialogReturnCodes.IDOK) != iRet)
				return;
                
			try
			{
				string strFilePath = strName.ToString();
				StreamWriter fw = File.CreateText(strFilePath);
				// Each item is read as a string.
				foreach (string strLine in m_listBox.Items)
					fw.WriteLine(strLine);
				fw.Flush();
				fw.Close();
			}
			catch (Exception oException)
			{
				// Failures while creating or writing the file are reported in a message box
				// instead of propagating.
				MessageBox.Show( oException.Message, m_wizardForm.WizardTitle, 
									MessageBoxButtons.OK, MessageBoxIcon.Hand );
			}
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
			this.btnSaveToFile = new DevComponents.DotNetBar.ButtonX();
			this.grpObjets = new System.Windows.Forms.GroupBox();
			this.m_listBox = new System.Windows.Forms.ListBox();
			this.grpObjets.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnSaveToFile
			// 
			this.btnSaveToFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnSaveToFile.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSaveToFile.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnSaveToFile.Enabled = false;
			this.btnSaveToFile.Location = new System.Drawing.Point(217, 347);
			this.btnSaveToFile.Name = "btnSaveToFile";
			this.btnSaveToFile.Size = new System.Drawing.Size(124, 23);
			this.btnSaveToFile.TabIndex = 1;
			this.btnSaveToFile.Text = "lblSaveToFile";
			this.btnSaveToFile.Click += new System.EventHandler(btnSaveToFile_Click);
			// 
			// grpObjets
			// 
			this.grpObjets.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.grpObjets.Controls.Add(this.m_listBox);
			this.grpObjets.Location = new System.Drawing.Point(3, 7);
			this.grpObjets.Name = "grpObjets";
			this.grpObjets.Size = new System.Drawing.Size(344, 334);
			this.grpObjets.TabIndex = 3;
			this.grpObjets.TabStop = false;
			this.grpObjets.Text = "lblObjects_exported";
			// 
			// m_listBox
			// 
			this.m_listBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.m_listBox.FormattingEnabled = true;
			this.m_listBox.Location = new System.Drawing.Point(4, 21);
			this.m_listBox.Name = "m_listBox";
			this.m_listBox.Size = new System.Drawing.Size(333, 303);
			this.m_listBox.TabIndex = 0;
			// 
			// FinalPage
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.btnSaveToFile);
			this.Controls.Add(this.grpObjets);
			this.Name = "FinalPage";
			this.Size = new System.Drawing.Size(350, 387);
			this.grpObjets.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		#endregion
	}
}
