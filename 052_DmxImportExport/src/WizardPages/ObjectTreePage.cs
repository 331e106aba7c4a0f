/*
 * Serves as the base for a wizard page that shows collected objects in a tree, with status labels
 * and a Save button that starts disabled. Subclasses fill the protected flags, banner keys and
 * text fields, and build the tree through InsertSortedNode, which keeps each node's children in
 * case-insensitive order. Saving writes the tree depth-first, one line per node, with four spaces
 * of indent per level, so the log mirrors the tree's shape.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using System.Text;


using DevComponents.DotNetBar ;

#endregion

namespace DmxImportExport.WizardPages
{
	/// <summary>
	/// Summary description for ObjectTreePage.
	/// </summary>
	public class ObjectTreePage : WizardGenericPage
	{
		protected bool			  m_jobDone;
		protected bool			  m_cancelInProgress;
		protected int			  m_errorCnt;

		// Variables for Text to be appearing on the page
		protected string		  m_strFormatProcessing = "";
		protected string		  m_taskTitleProc = "";
		protected string		  m_taskDetailsProc = "";
		protected string		  m_taskTitleDone = "";
		protected string		  m_taskDetailsDone = "";
		protected string		  m_strDataCollected = "";
		protected string		  m_lblNext = "";

		private System.ComponentModel.IContainer components;
		protected System.Windows.Forms.GroupBox grpObjets;
		protected System.Windows.Forms.TreeView m_dataTree;
		protected System.Windows.Forms.Label lblStatusLabel;
		protected System.Windows.Forms.Label lblCurrentStatus;
		protected ButtonX btnSaveToFile;
		#region Constructor(s)

		//////////////////////////////////////////////////////////////////////
		//
		public ObjectTreePage()
		{
			InitializeComponent();
		}

		//////////////////////////////////////////////////////////////////////
		//
		public ObjectTreePage(WizardForm wizardForm) : base(wizardForm)
		{
			InitializeComponent();

			// Only this constructor loads the processing format; the parameterless one leaves it
			// empty.
			m_strFormatProcessing			= m_wizardForm.LocalizedResourceManager.GetLocalizedString("txtProcessingMap");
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
			if(Convert.ToInt32(ImportExport.DialogReturnCodes.IDOK) != iRet)
				return;
                
			try
			{
				string strFilePath = strName.ToString();
				StreamWriter fw = File.CreateText(strFilePath);
				// The recursion starts at the root collection, so every node in the tree is
				// written.
				this.WriteNodesToFile(fw, m_dataTree.Nodes);
				fw.Flush();
				fw.Close();
			}
			catch (Exception oException)
			{
				MessageBox.Show( oException.Message, m_wizardForm.WizardTitle, 
									MessageBoxButtons.OK, MessageBoxIcon.Hand );
			}
		}

		//////////////////////////////////////////////////////////////////////
		//
		private void WriteNodesToFile( StreamWriter fw, TreeNodeCollection nodes)
		{
			// An empty or null collection ends that branch of the recursion.
			if(null == nodes || 0 == nodes.Count)
				return;

			foreach(TreeNode curNode in nodes)
			{
				// Local variables
				string	strText = "";
				// Adjust text for the level
				for(int i = 0; i < curNode.Level; ++i )
					strText += "    ";
				// Indent comes from the node's depth: a node at Level 2 named "Item" is written as
				// eight spaces followed by "Item".
				strText += curNode.Text;
				fw.WriteLine(strText);
				
				// Children follow their parent directly, which keeps the output depth-first.
				if (curNode.Nodes.Count > 0)
					WriteNodesToFile(fw, curNode.Nodes);
			}
		}

		//////////////////////////////////////////////////////////////////////
		// sorted insertion
		protected TreeNode InsertSortedNode( TreeNode parentNode, string name)
		{
			// A null parent adds nothing and returns null, so callers must handle a missing node.
			if(null == parentNode)
				return null;

			// Linear scan that inserts before the first child comparing greater, ignoring case.
			// For children "alpha" and "Gamma", inserting "Beta" lands at index 1. An equal name
			// goes after its existing match.
			for(int i = 0; i < parentNode.Nodes.Count; ++i)
			{
				TreeNode curNode = parentNode.Nodes[i];
				if(String.Compare(curNode.Text, name,  StringComparison.InvariantCultureIgnoreCase) > 0)
					return parentNode.Nodes.Insert(i, name);
			}
			// Appends when no child sorts after the name, which includes an empty child list.
			// Order holds only if every child was added through this method.
			return parentNode.Nodes.Add(name);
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
			this.grpObjets = new System.Windows.Forms.GroupBox();
			this.m_dataTree = new System.Windows.Forms.TreeView();
			this.lblStatusLabel = new System.Windows.Forms.Label();
			this.lblCurrentStatus = new System.Windows.Forms.Label();
			this.btnSaveToFile = new ButtonX();
			this.grpObjets.SuspendLayout();
			this.SuspendLayout();
			// 
			// grpObjets
			// 
			this.grpObjets.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.grpObjets.Controls.Add(this.btnSaveToFile);
			this.grpObjets.Controls.Add(this.m_dataTree);
			this.grpObjets.Location = new System.Drawing.Point(3, 7);
			this.grpObjets.Name = "grpObjets";
			this.grpObjets.Size = new System.Drawing.Size(344, 337);
			this.grpObjets.TabIndex = 0;
			this.grpObjets.TabStop = false;
			this.grpObjets.Text = "lblObjects_for_export";
			// 
			// m_dataTree
			// 
			this.m_dataTree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.m_dataTree.Location = new System.Drawing.Point(3, 19);
			this.m_dataTree.Name = "m_dataTree";
			this.m_dataTree.Size = new System.Drawing.Size(335, 283);
			this.m_dataTree.TabIndex = 9;
			// 
			// lblStatusLabel
			// 
			this.lblStatusLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.lblStatusLabel.AutoSize = true;
			this.lblStatusLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(186)));
			this.lblStatusLabel.Location = new System.Drawing.Point(3, 347);
			this.lblStatusLabel.Name = "lblStatusLabel";
			this.lblStatusLabel.Size = new System.Drawing.Size(56, 13);
			this.lblStatusLabel.TabIndex = 1;
			this.lblStatusLabel.Text = "lblStatus";
			// 
			// lblCurrentStatus
			// 
			this.lblCurrentStatus.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.lblCurrentStatus.AutoSize = true;
			this.lblCurrentStatus.Location = new System.Drawing.Point(4, 369);
			this.lblCurrentStatus.Name = "lblCurrentStatus";
			this.lblCurrentStatus.Size = new System.Drawing.Size(33, 13);
			this.lblCurrentStatus.TabIndex = 2;
			this.lblCurrentStatus.Text = "Done";
			// 
			// btnSaveToFile
			// 
			this.btnSaveToFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnSaveToFile.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSaveToFile.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnSaveToFile.Enabled = false;
			this.btnSaveToFile.Location = new System.Drawing.Point(214, 308);
			this.btnSaveToFile.Name = "btnSaveToFile";
			this.btnSaveToFile.Size = new System.Drawing.Size(124, 23);
			this.btnSaveToFile.TabIndex = 3;
			this.btnSaveToFile.Text = "lblSaveToFile";
			this.btnSaveToFile.Click += new System.EventHandler(btnSaveToFile_Click);
			// 
			// ObjectTreePage
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.lblCurrentStatus);
			this.Controls.Add(this.lblStatusLabel);
			this.Controls.Add(this.grpObjets);
			this.Name = "ObjectTreePage";
			this.Size = new System.Drawing.Size(350, 387);
			this.grpObjets.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

        #endregion Component Designer generated code	
    }
}
