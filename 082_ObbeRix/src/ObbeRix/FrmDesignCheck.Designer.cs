using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.IO;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using DevComponents.DotNetBar.Controls;
using DranoTo;

namespace ObbeRix
{
	internal partial class FrmDesignCheck
		: Form
	{
		#region Windows Form Designer generated code 
		public FrmDesignCheck(DesignerPane masterPane) 
			: base()
		{
			m_masterPane = masterPane;
			InitializeInstanceFields();
			InitializeComponent();
			LocalizeControls(base.Controls);
			int icnt = 0;
			for (icnt = 0; icnt < this.dataGridView.ColumnCount; ++icnt)
			{
				try
				{
					string newTitle = DMPWClient.LocalizedResourceManager().GetLocalizedString(this.dataGridView.Columns[icnt].HeaderText);
					if (null != newTitle && 0 < newTitle.Length)
					{
						this.dataGridView.Columns[icnt].HeaderText = newTitle;
					}
				}
				catch (Exception eee)
				{
				}
			}

			try
			{
				this.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("FrmConsistencyCheck");
				this.Icon = System.Drawing.Icon.FromHandle((System.IntPtr)(Module1.aaApi_GetProductIcon(1)));
			}
			catch (Exception eee)
			{
			}
		}
		
		//Form overrides dispose to clean up the component list.
		[HandleProcessCorruptedStateExceptions]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing)
				{
					DisposeObject(true);
				}
				else
				{
					DisposeObject(false);
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}
		
		//Required by the Windows Form Designer
		private System.ComponentModel.IContainer components;
		public System.Windows.Forms.Button cmdSave;
		public System.Windows.Forms.Button cmdSelectProject;
		public System.Windows.Forms.TextBox txtProject;
		public System.Windows.Forms.Button cmdCheck;
		public System.Windows.Forms.GroupBox Frame1;
		public System.Windows.Forms.Button cmdClose;
		private void  DisposeObject(bool Disposing)
		{
            if (Disposing)
            {
                if (components != null) {
                    components.Dispose();
                }
            }
		}
		public System.Windows.Forms.Label Label2;
		//NOTE: The following procedure is required by the Windows Form Designer
		//It can be modified using the Windows Form Designer.  
		//Do not modify it using the code editor.
		private System.Windows.Forms.ImageList m_gridImgList;
		private void  InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Windows.Forms.DataGridViewCellStyle DataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmDesignCheck));
			System.Windows.Forms.DataGridViewCellStyle DataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle DataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle DataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
			this.cmdClose = new System.Windows.Forms.Button();
			this.cmdSave = new System.Windows.Forms.Button();
			this.Frame1 = new System.Windows.Forms.GroupBox();
			this.cmdSelectProject = new System.Windows.Forms.Button();
			this.txtProject = new System.Windows.Forms.TextBox();
			this.cmdCheck = new System.Windows.Forms.Button();
			this.Label2 = new System.Windows.Forms.Label();
			this.dataGridView = new DevComponents.DotNetBar.Controls.DataGridViewX();
			this.m_gridImgList = new System.Windows.Forms.ImageList(this.components);
			this.ColDesignMap = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colRefreshStatus = new System.Windows.Forms.DataGridViewImageColumn();
            this.colOpenFix = new System.Windows.Forms.DataGridViewImageColumn();
			this.ColDocumentStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.ColRequirementOutOfDate = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.ColConditionViolated = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.colDesignOutOfSync = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.Frame1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)this.dataGridView).BeginInit();
			this.SuspendLayout();
			this.cmdClose.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
			this.cmdClose.BackColor = System.Drawing.SystemColors.Control;
			this.cmdClose.Cursor = System.Windows.Forms.Cursors.Default;
			this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmdClose.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText;
			this.cmdClose.Location = new System.Drawing.Point(777, 489);
			this.cmdClose.Name = "cmdClose";
			this.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.cmdClose.Size = new System.Drawing.Size(94, 20);
			this.cmdClose.TabIndex = 12;
			this.cmdClose.Text = "lblDone";
			this.cmdClose.UseVisualStyleBackColor = false;
			this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
			this.cmdSave.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
			this.cmdSave.BackColor = System.Drawing.SystemColors.Control;
			this.cmdSave.Cursor = System.Windows.Forms.Cursors.Default;
			this.cmdSave.Enabled = false;
			this.cmdSave.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmdSave.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.cmdSave.ForeColor = System.Drawing.SystemColors.ControlText;
			this.cmdSave.Location = new System.Drawing.Point(673, 489);
			this.cmdSave.Name = "cmdSave";
			this.cmdSave.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.cmdSave.Size = new System.Drawing.Size(94, 20);
			this.cmdSave.TabIndex = 11;
			this.cmdSave.Text = "lblExportToCSV";
			this.cmdSave.UseVisualStyleBackColor = false;
			this.cmdSave.Click += new System.EventHandler(this.cmdSave_Click);
			this.Frame1.Anchor = (System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
			this.Frame1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.Frame1.BackColor = System.Drawing.SystemColors.Control;
			this.Frame1.Controls.Add(this.cmdSelectProject);
			this.Frame1.Controls.Add(this.txtProject);
			this.Frame1.Controls.Add(this.cmdCheck);
			this.Frame1.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.Frame1.ForeColor = System.Drawing.SystemColors.ControlText;
			this.Frame1.Location = new System.Drawing.Point(5, 1);
			this.Frame1.Name = "Frame1";
			this.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.Frame1.Size = new System.Drawing.Size(867, 85);
			this.Frame1.TabIndex = 14;
			this.Frame1.TabStop = false;
			this.Frame1.Text = "lblProject";
			//cmdSelectProject
			this.cmdSelectProject.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right));
			this.cmdSelectProject.BackColor = System.Drawing.SystemColors.Control;
			this.cmdSelectProject.Cursor = System.Windows.Forms.Cursors.Default;
			this.cmdSelectProject.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmdSelectProject.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.cmdSelectProject.ForeColor = System.Drawing.SystemColors.ControlText;
			this.cmdSelectProject.Location = new System.Drawing.Point(788, 17);
			this.cmdSelectProject.Name = "cmdSelectProject";
			this.cmdSelectProject.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.cmdSelectProject.Size = new System.Drawing.Size(70, 20);
			this.cmdSelectProject.TabIndex = 1;
			this.cmdSelectProject.Text = "lblSelect";
			this.cmdSelectProject.UseVisualStyleBackColor = false;
			this.cmdSelectProject.Click += new System.EventHandler(this.cmdSelectProject_Click);
			//txtProject
			this.txtProject.AcceptsReturn = true;
			this.txtProject.Anchor = (System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
			this.txtProject.BackColor = System.Drawing.SystemColors.Window;
			this.txtProject.Cursor = System.Windows.Forms.Cursors.IBeam;
			this.txtProject.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.txtProject.ForeColor = System.Drawing.SystemColors.WindowText;
			this.txtProject.Location = new System.Drawing.Point(15, 17);
			this.txtProject.MaxLength = 0;
			this.txtProject.Name = "txtProject";
			this.txtProject.ReadOnly = true;
			this.txtProject.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.txtProject.Size = new System.Drawing.Size(763, 20);
			this.txtProject.TabIndex = 0;
			//cmdCheck
			this.cmdCheck.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right));
			this.cmdCheck.AutoSize = true;
			this.cmdCheck.BackColor = System.Drawing.SystemColors.Control;
			this.cmdCheck.Cursor = System.Windows.Forms.Cursors.Default;
			this.cmdCheck.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.cmdCheck.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.cmdCheck.ForeColor = System.Drawing.SystemColors.ControlText;
			this.cmdCheck.Location = new System.Drawing.Point(788, 43);
			this.cmdCheck.Name = "cmdCheck";
			this.cmdCheck.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.cmdCheck.Size = new System.Drawing.Size(70, 23);
			this.cmdCheck.TabIndex = 2;
			this.cmdCheck.Text = "lblCheck";
			this.cmdCheck.UseVisualStyleBackColor = false;
			this.cmdCheck.Click += new System.EventHandler(this.cmdCheck_Click);
			//Label2
			this.Label2.AutoSize = true;
			this.Label2.BackColor = System.Drawing.SystemColors.Control;
			this.Label2.Cursor = System.Windows.Forms.Cursors.Default;
			this.Label2.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			this.Label2.ForeColor = System.Drawing.SystemColors.ControlText;
			this.Label2.Location = new System.Drawing.Point(4, 88);
			this.Label2.Name = "Label2";
			this.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.Label2.Size = new System.Drawing.Size(76, 14);
			this.Label2.TabIndex = 13;
			this.Label2.Text = "lblDesignMaps";
			//dataGridView
			this.dataGridView.AllowUserToAddRows = false;
			this.dataGridView.AllowUserToDeleteRows = false;
			this.dataGridView.AllowUserToOrderColumns = true;
			this.dataGridView.AllowUserToResizeRows = false;
			this.dataGridView.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.dataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
			this.dataGridView.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] { ColDesignMap, colRefreshStatus, colOpenFix, ColDocumentStatus, ColRequirementOutOfDate, ColConditionViolated, colDesignOutOfSync });
			DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
			DataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 186);
			DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
			DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText;
			DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.dataGridView.DefaultCellStyle = DataGridViewCellStyle2;
			this.dataGridView.GridColor = System.Drawing.Color.FromArgb(208, 215, 229);
			this.dataGridView.Location = new System.Drawing.Point(5, 105);
			this.dataGridView.Name = "dataGridView";
			this.dataGridView.RowHeadersVisible = false;
			this.dataGridView.Size = new System.Drawing.Size(865, 365);
			this.dataGridView.TabIndex = 17;
			this.dataGridView.CellContentDoubleClick += this.OnCellContentDblClick;
			this.dataGridView.CellContentClick += this.OnCellContentClick;
			//m_gridImgList
			this.m_gridImgList.ImageStream = (System.Windows.Forms.ImageListStreamer)resources.GetObject("m_gridImgList.ImageStream");
			this.m_gridImgList.TransparentColor = System.Drawing.Color.Transparent;
			this.m_gridImgList.Images.SetKeyName(0, "wrench.png");
			this.m_gridImgList.Images.SetKeyName(1, "readwrit.png");
			this.m_gridImgList.Images.SetKeyName(2, "refresh.png");
			this.m_gridImgList.Images.SetKeyName(3, "data_out.png");
			this.m_gridImgList.Images.SetKeyName(4, "empty.png");
			//ColDesignMap
			this.ColDesignMap.HeaderText = "lblDesignMap";
			this.ColDesignMap.Name = "ColDesignMap";
			this.ColDesignMap.ReadOnly = true;
			this.ColDesignMap.Resizable = System.Windows.Forms.DataGridViewTriState.True;
			this.ColDesignMap.ToolTipText = "Repair";
			this.ColDesignMap.Width = 300;
			//colRefreshStatus
			this.colRefreshStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.colRefreshStatus.FillWeight = 24F;
			this.colRefreshStatus.HeaderText = "lblRefreshStatus";
			this.colRefreshStatus.MinimumWidth = 24;
			this.colRefreshStatus.Name = "colRefreshStatus";
			this.colRefreshStatus.ReadOnly = true;
			this.colRefreshStatus.Resizable = System.Windows.Forms.DataGridViewTriState.False;
			this.colRefreshStatus.Width = 24;
			//colOpenFix
			this.colOpenFix.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.colOpenFix.FillWeight = 24F;
			this.colOpenFix.HeaderText = "lblOpenFixAction";
			this.colOpenFix.MinimumWidth = 24;
			this.colOpenFix.Name = "colOpenFix";
			this.colOpenFix.ReadOnly = true;
			this.colOpenFix.Resizable = System.Windows.Forms.DataGridViewTriState.False;
			this.colOpenFix.Width = 24;
			// ColDocumentStatus
			this.ColDocumentStatus.HeaderText = "lblDocumentStatus";
			this.ColDocumentStatus.Name = "ColDocumentStatus";
			this.ColDocumentStatus.ReadOnly = true;
			this.ColDocumentStatus.Width = 120;
			DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleCenter;
			this.ColRequirementOutOfDate.DefaultCellStyle = DataGridViewCellStyle1;
			this.ColRequirementOutOfDate.HeaderText = "lblRequirementOutOfDate";
			this.ColRequirementOutOfDate.Name = "ColRequirementOutOfDate";
			this.ColRequirementOutOfDate.ReadOnly = true;
			this.ColRequirementOutOfDate.Width = 150;
			DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
			this.ColConditionViolated.DefaultCellStyle = DataGridViewCellStyle7;
			this.ColConditionViolated.HeaderText = "lblConditionViolated";
			this.ColConditionViolated.Name = "ColConditionViolated";
			this.ColConditionViolated.ReadOnly = true;
			this.ColConditionViolated.Width = 120;
			DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
			this.colDesignOutOfSync.DefaultCellStyle = DataGridViewCellStyle5;
			this.colDesignOutOfSync.HeaderText = "lblDesignOutOfSync";
			this.colDesignOutOfSync.Name = "colDesignOutOfSync";
			this.colDesignOutOfSync.ReadOnly = true;
			this.colDesignOutOfSync.Width = 120;
			//
			// FrmDesignCheck
			//
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
			this.ClientSize = new System.Drawing.Size(885, 515);
			this.Controls.Add(this.dataGridView);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.cmdSave);
			this.Controls.Add(this.Frame1);
			this.Controls.Add(this.Label2);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.MinimumSize = new System.Drawing.Size(300, 400);
			this.Name = "FrmDesignCheck";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "FrmConsistencyCheck";
			this.Load += this.frmDesignCheck_Load;
			this.FormClosed += this.OnClose;
			this.Frame1.ResumeLayout(false);
			this.Frame1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)this.dataGridView).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion 
		
		private System.Windows.Forms.DataGridViewTextBoxColumn ColDesignMap;
		private System.Windows.Forms.DataGridViewImageColumn colRefreshStatus;
		private System.Windows.Forms.DataGridViewImageColumn colOpenFix;
		private System.Windows.Forms.DataGridViewTextBoxColumn ColDocumentStatus;
		private System.Windows.Forms.DataGridViewTextBoxColumn ColRequirementOutOfDate;
		private System.Windows.Forms.DataGridViewTextBoxColumn ColConditionViolated;
		private System.Windows.Forms.DataGridViewTextBoxColumn colDesignOutOfSync;
		private DevComponents.DotNetBar.Controls.DataGridViewX dataGridView;
		
		protected DranoTo.KNProject m_project;
		private string MsgBoxTitle;
		protected System.Collections.ArrayList m_logResult;
		protected DesignerPane m_masterPane;


		protected void cmdCheck_Click(System.Object eventSender, System.EventArgs eventArgs)
		{
			if (null == m_project)
			{
				PWUtil.PWWrapper.ShowErrorMessage("ErrNoProjectSelected");
			}
			else
			{
				cmdSave.Enabled = false;
				cmdCheck.Enabled = false;
				cmdSelectProject.Enabled = false;
				FrmDesignCheckProgress progress = new FrmDesignCheckProgress(this, -1);
				progress.RunCheck();
				Cursor = System.Windows.Forms.Cursors.Arrow;
				cmdCheck.Enabled = true;
				cmdSelectProject.Enabled = true;
				cmdSave.Enabled = (0 < this.dataGridView.RowCount);
			}
		}
		protected void cmdClose_Click(System.Object eventSender, System.EventArgs eventArgs)
		{
			Close();
		}
		
		protected string CheckViolatedCondition(ref DranoTo.KNDesignMap in_dm)
		{
            foreach (DranoTo.KNDesignMapNode kdmnode in in_dm.Nodes)
            {
                try
                {
                    if (!kdmnode.KNNode.IsConditionSatisfied)
                    {
                        return "X";
                    }
                }
                catch (Exception eee)
                {
                    return DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatusError");
                }
            }
			
			return "";
		}
		
		protected string CheckSynced(ref DranoTo.KNDesignMap in_dm, System.Collections.SortedList checkedNodes)
		{
			string result = "";
			DranoTo.KNDesignMapNodes nodes = in_dm.Nodes;
			System.Collections.Hashtable openedObjects = new System.Collections.Hashtable();
			try
			{
				foreach (DranoTo.KNDesignMapNode kdmnode in nodes)
				{
					bool nodeSynced = false;
					if (null != kdmnode.KNNode.LegacyObject)
					{
						if(null != checkedNodes && checkedNodes.Contains(kdmnode.ID))
						{
							nodeSynced = (bool)checkedNodes[kdmnode.ID];
						}
						else
						{
							nodeSynced = !kdmnode.KNNode.TestConsitencySynced(openedObjects);
							if (null != checkedNodes)
							{
								checkedNodes.Add(kdmnode.ID, nodeSynced);
							}
						}
						
						if (nodeSynced == true)
						{
							result = "X";
						}
					}
				}
			}
			catch (Exception eee)
			{
				return DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatusError");
			}
			finally
			{
				try
				{
					foreach (DranoTo.KNLegacyObject legacyObject in openedObjects.Values)
					{
						DranoTo.ApplicationLinker linker = m_masterPane.GetKNSystem().GetApplicationLinkers().GetApplicationLinker(legacyObject.LegacyObjectType);
						if (null != linker)
						{
							if (m_masterPane.GetKNSystem().Repository.IsDocCheckedOutToMe(legacyObject.Document))
							{
								continue;
							}
							linker.CloseObject(legacyObject);
						}
					}
				}
				catch (Exception eee)
				{
				}
			}
			return result;
		}
		
		protected string CheckDMOutOfDate(ref DranoTo.KNDesignMap in_dm)
		{
			foreach (DranoTo.KNDesignMapNode kdmnode in in_dm.Nodes)
			{
				try
				{
					long latestRevisionNumber = kdmnode.KNNode.LatestRevision;
					if( kdmnode.Revision < latestRevisionNumber)
					{
						return "X";
					}
				}
				catch (Exception eee)
				{
					return DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatusError");
				}
			}
			return "";
		}
		
		protected void cmdSave_Click(System.Object eventSender, System.EventArgs eventArgs)
		{
			if (0 < this.dataGridView.RowCount)
			{
				System.Windows.Forms.SaveFileDialog myFileDialog = new System.Windows.Forms.SaveFileDialog();
				string subFilter1 = DMPWClient.LocalizedResourceManager().GetLocalizedString("csvFiles");
				string subFilter2 = DMPWClient.LocalizedResourceManager().GetLocalizedString("allFiles");
				string strFilter = string.Format("{0} (*.csv)|*.csv|{1} (*.*)|*.*", subFilter1, subFilter2);
				myFileDialog.Filter = strFilter;
				if (System.Windows.Forms.DialogResult.OK == myFileDialog.ShowDialog(this))
				{
					string strNewValue;
					object val;
					System.IO.StreamWriter strmWriter;
					int icolumnIndex;
					int irowIndex;
					try
					{
						FileStream fs = System.IO.File.Create(myFileDialog.FileName);
						if (null != fs)
						{
							strmWriter = new System.IO.StreamWriter(fs);
							strNewValue = "";
							for (icolumnIndex = 0; icolumnIndex < this.dataGridView.ColumnCount; icolumnIndex++)
							{
								switch(icolumnIndex)
								{
									case 2:
										break;
									case 1:
										break;
									default:
										strNewValue = strNewValue + this.dataGridView.Columns[icolumnIndex].HeaderText;
										strNewValue = strNewValue + ";";
										break;
								}
							}
							strmWriter.WriteLine(strNewValue);
							for (irowIndex = 0; irowIndex < this.dataGridView.RowCount; irowIndex++)
							{
								strNewValue = "";
								for (icolumnIndex = 0; icolumnIndex < this.dataGridView.ColumnCount; icolumnIndex++)
								{
									switch(icolumnIndex)
									{
										case 2:
											break;
										case 1:
											break;
										default:
											val = this.dataGridView[icolumnIndex, irowIndex].Value;
											if (null != val)
											{
												strNewValue = strNewValue + System.Convert.ToString(val);
											}
											strNewValue = strNewValue + ";";
											break;
									}
								}
								strmWriter.WriteLine(strNewValue);
							}
							strmWriter.Flush();
							strmWriter.Close();
						}
					}
					catch (Exception eee)
					{
						PWUtil.PWWrapper.ShowErrorMessage("ErrWriteToFile");
						return;
					}
					
					Process.Start(myFileDialog.FileName);
				}
			}
			return;
		}
		
		protected void cmdSelectProject_Click(System.Object eventSender, System.EventArgs eventArgs)
		{
			DranoTo.KNDialogue kndialogue = new DranoTo.KNDialogue();
			kndialogue.Project = m_project;
			DranoTo.KNProject proj = kndialogue.GetProject(false);
			if (null != proj)
			{
				SetProject(proj);
			}
		}
		
		protected void frmDesignCheck_Load(System.Object eventSender, System.EventArgs eventArgs)
		{
			DranoTo.KNSystem knSystem = new DranoTo.KNSystem();
		}

		protected void OnClose(object sender, System.Windows.Forms.FormClosedEventArgs e)
		{
			m_masterPane.SetConsitencyCheckForm(null);
		}
		
		protected void OnCellContentClick(object sender, System.Windows.Forms.DataGridViewCellEventArgs e)
		{
			if (0 <= e.RowIndex && null != m_masterPane)
			{
				if (2 == e.ColumnIndex || 1 == e.ColumnIndex) //action button column
				{
					if (1 == e.ColumnIndex)	// refresh / rerun
					{
						if(null != this.dataGridView.Rows[e.RowIndex].Cells[1].Tag)
						{
							RunCheckForSingleRow(e.RowIndex);
						}
					}
					else if (null != this.dataGridView.Rows[e.RowIndex].Cells[2].Tag)	// fix / open
					{
						GridCollumnWithButtons nameCell = (GridCollumnWithButtons)this.dataGridView.Rows[e.RowIndex].Cells[0];
						switch (nameCell.m_testItem.m_status)
						{
						case DranoTo.KNDesignMapLoadStatus.DOC_CHECKED_OUT://DM refresh
						case DranoTo.KNDesignMapLoadStatus.DXP_NEWER_FILE_CHECKED_OUT:
						case DranoTo.KNDesignMapLoadStatus.DXP_OLDER_FILE_CHECKED_OUT:
							{
								DranoTo.KNDesignMap openToClose = GetMasterPane().OpenExistingDesignMap(nameCell.m_testItem.m_doc, false);
								if (null != openToClose)
								{
									RunCheckForSingleRow(e.RowIndex);
								}
							}
							break;
						case DranoTo.KNDesignMapLoadStatus.Valid:
						case DranoTo.KNDesignMapLoadStatus.NeedAttention:
						case DranoTo.KNDesignMapLoadStatus.DOC_OUT_OF_DATE://DM Check out
						case DranoTo.KNDesignMapLoadStatus.SUCCESS_BOTH_CHK_IN:
							{
								if (DranoTo.KNDesignMapLoadStatus.DOC_OUT_OF_DATE != nameCell.m_testItem.m_status)
								{
									GetMasterPane().OpenExistingDesignMap(nameCell.m_testItem.m_doc, false);
								}
								DranoTo.KNDesignMap pane = GetMasterPane().OpenExistingDesignMap(nameCell.m_testItem.m_doc, false);
								if(null != pane)
								{
									pane.Commit();
									RunCheckForSingleRow(e.RowIndex);
								}
							}
							break;
						case DranoTo.KNDesignMapLoadStatus.MissingFile://export dxp
							{
								DranoTo.KNDesignMap fromFile = new DranoTo.KNDialogue().CreateDesignMap(GetProject(), nameCell.m_testItem.m_designMap.Name);
								if(null != fromFile)
								{
									if (GetMasterPane().GetKNSystem().GetClient().MergeDesignMap(fromFile, nameCell.m_testItem.m_designMap))
									{
										if (fromFile.Commit())
										{
											nameCell.m_testItem.m_doc = fromFile.Document;
											nameCell.m_testItem.m_status = DranoTo.KNDesignMapLoadStatus.SUCCESS_BOTH_CHK_IN;
											nameCell.m_testItem.m_designMap = null;
											if (null != GetMasterPane().OpenExistingDesignMap(nameCell.m_testItem.m_doc, false))
											{
												RunCheckForSingleRow(e.RowIndex);
											}
										}
									}
								}
							}
							break;
						default:
							break;
						}
					}
				}
			}
		}
		
		protected void OnCellContentDblClick(object sender, System.Windows.Forms.DataGridViewCellEventArgs e)
		{
			if (0 <= e.RowIndex && null != m_masterPane)
			{
				if(2 != e.ColumnIndex && 1 != e.ColumnIndex)
				{
					if (null != this.dataGridView.Rows[e.RowIndex].Cells[0].Tag)
					{
						m_masterPane.OpenExistingDesignMap((DranoTo.KNDocument)this.dataGridView.Rows[e.RowIndex].Cells[0].Tag, false);
					}
				}
			}
		}

		public void SetProject(DranoTo.KNProject project)
		{
			this.m_project = project;
			string projectDisplayName;
			if(null != project)
			{
				projectDisplayName = PWUtil.PWWrapper.GetProjectPWURL(project.ID);
				if (null == projectDisplayName)
				{
					projectDisplayName = m_project.DisplayName;
				}
				
				this.txtProject.Text = projectDisplayName;
			}
			else
			{
				this.txtProject.Text = "";
			}
			AddRowsFromProject();
			cmdCheck.Enabled = true;
			cmdSelectProject.Enabled = true;
			cmdSave.Enabled = (0 < this.dataGridView.RowCount);
		}
		public DranoTo.KNProject GetProject()
		{
			return this.m_project;
		}
		
		public void RunCheckForSingleRow(int rowNum, FrmDesignCheckProgress progress, bool closeProgress, System.Collections.SortedList checkedOutOfSyncNodes)
		{
            DranoTo.KNDesignMap designMap = null;
			int progressStep = 3;
			string result = DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatusInProgress");
			string resultError = DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatusError");
			GridCollumnWithButtons nameCell = (GridCollumnWithButtons)this.dataGridView.Rows[rowNum].Cells[0];
			DesignMapTestItem testItem = nameCell.m_testItem;
			DranoTo.KNDocument document = testItem.m_doc;
			if (null != document)
			{
				testItem.m_status = DranoTo.KNDesignMapLoadStatus.Valid;

				ResetButtons(rowNum);
				try
				{
					m_masterPane.GetKNSystem().Repository.GetLatestVersion(document, true);
					this.dataGridView.Rows[rowNum].Cells[3].Value = result;
					designMap = new DranoTo.KNDesignMap();
					testItem.m_status = designMap.LoadAntTestStatus(document);
					if (DranoTo.KNDesignMapLoadStatus.Valid != testItem.m_status)
					{
						if (null != progress)
						{
							int i;
							for (i = 0; i < progressStep; ++i)
							{
								progress.barProgress.PerformStep();
							}
						}

						UpdateRowByStatus(rowNum);
						
						if (closeProgress && null != progress)
						{
							progress.Close();
						}
						
						return;
					}
					this.dataGridView.Rows[rowNum].Cells[4].Value = result;
					string _out = CheckDMOutOfDate(ref designMap);
					this.dataGridView.Rows[rowNum].Cells[4].Value = _out;
					if (0 == string.Compare(_out, "X"))
					{
						testItem.m_status = DranoTo.KNDesignMapLoadStatus.NeedAttention;
					}
					if (null != progress)
					{
						progress.barProgress.PerformStep();
					}

					progressStep = 2;
					//Result of "Design Condition Violated" line
					this.dataGridView.Rows[rowNum].Cells[5].Value = result;
					_out = CheckViolatedCondition(ref designMap);
					this.dataGridView.Rows[rowNum].Cells[5].Value = _out;
					if (0 == string.Compare(_out, "X"))
					{
						testItem.m_status = DranoTo.KNDesignMapLoadStatus.NeedAttention;
					}
					if (null != progress)
					{
						progress.barProgress.PerformStep();
					}

					progressStep = 1;
					//Result of "Design Out of Sync" line
					this.dataGridView.Rows[rowNum].Cells[6].Value = result;
					_out = CheckSynced(ref designMap, checkedOutOfSyncNodes);
					this.dataGridView.Rows[rowNum].Cells[6].Value = _out;
					if (0 == string.Compare(_out, "X"))
					{
						testItem.m_status = DranoTo.KNDesignMapLoadStatus.NeedAttention;
					}
					if (null != progress)
					{
						progress.barProgress.PerformStep();
					}

					progressStep = 0;
					//Result of "Design Map Status" line
					UpdateRowByStatus(rowNum);					
				}
				catch (Exception eee)
				{
					testItem.m_status = DranoTo.KNDesignMapLoadStatus.FAIL;
					UpdateRowByStatus(rowNum);
					this.dataGridView.Rows[rowNum].Cells[3].Value = resultError;
					if (null != progress && 0 < progressStep)
					{
						for (int i = progressStep; 0 < i; --i)
						{
							progress.barProgress.PerformStep();
						}
					}
				}
                if (closeProgress && null != progress)
                {
                    progress.Close();
                }
			}
		}
		
		public void RunCheckForSingleRow(int rowNum)
		{
			FrmDesignCheckProgress progress = new FrmDesignCheckProgress(this, rowNum);
			progress.RunCheck();
		}
		public DesignerPane GetMasterPane()
		{
			return this.m_masterPane;
		}

		private void LocalizeControls(Control.ControlCollection controls)
		{
			if (null != controls)
			{
				int i;
				for (i = 0; i < controls.Count; ++i)
				{
					if (null != controls[i].Controls)
						LocalizeControls(controls[i].Controls);
					try
					{
						string newTitle = DMPWClient.LocalizedResourceManager().GetLocalizedString(controls[i].Text);
						if (null != newTitle && 0 < newTitle.Length)
						{
							controls[i].Text = newTitle;
						}
					}
					catch (Exception eee)
					{
					}
				}
			}
		}
		private void UpdateRowByStatus(int rowNum)
		{
			GridCollumnWithButtons nameCell = (GridCollumnWithButtons)this.dataGridView.Rows[rowNum].Cells[0];
			this.dataGridView.Rows[rowNum].Cells[3].Value = nameCell.m_testItem.ToString();
			ResetButtons(rowNum);
			int j = 0;
			if (0 < this.dataGridView.Rows[rowNum].Cells.Count)
			{
				do
				{
					Color cellColor = nameCell.m_testItem.ToColor();
					this.dataGridView.Rows[rowNum].Cells[j].Style.BackColor = cellColor;
					++j;
				}
				while (j < this.dataGridView.Rows[rowNum].Cells.Count);
			}
		}
		private void ClearRows()
		{
			this.dataGridView.Rows.Clear();
		}
		private void AddRowsFromProject()
		{
			ClearRows();
			int row;
			int i;
			DranoTo.KNDesignMap[] DMArr = null;
			System.Collections.ArrayList kndd = m_project.GetDocuments(true, true);
			SortedList list = new SortedList();
			foreach (DranoTo.KNDocument elem in kndd)
			{
				list.Add(elem.ID, elem);
			}
			DMArr = m_project.GetAllDesignMaps();
			if (null != DMArr)
			{
				i = 0;
				if (i < DMArr.Length)
				{
					do
					{
						if (!list.ContainsKey(DMArr[i].URI))
						{
							row = this.dataGridView.Rows.Add(1);
							GridCollumnWithButtons nameCell = new GridCollumnWithButtons(new DesignMapTestItem(DranoTo.KNDesignMapLoadStatus.MissingFile, null, DMArr[i]));
							this.dataGridView.Rows[row].Cells[0] = nameCell;
							this.dataGridView.Rows[row].Cells[0].Value = DMArr[i].Name;
							this.dataGridView.Rows[row].Cells[4].Value = "";
							this.dataGridView.Rows[row].Cells[5].Value = "";
							this.dataGridView.Rows[row].Cells[6].Value = "";
							UpdateRowByStatus(row);
						}
						i++;
					} while (i < DMArr.Length);
				}
			}
			foreach (DranoTo.KNDocument doc in kndd)
			{
				GridCollumnWithButtons nameCell = new GridCollumnWithButtons(new DesignMapTestItem(DranoTo.KNDesignMapLoadStatus.SUCCESS_BOTH_CHK_IN, doc, null));
				row = this.dataGridView.Rows.Add(1);
				this.dataGridView.Rows[row].Cells[0] = nameCell;
				this.dataGridView.Rows[row].Cells[0].Tag = doc;
				this.dataGridView.Rows[row].Cells[0].Value = doc.DisplayName;
				this.dataGridView.Rows[row].Cells[4].Value = "";
				this.dataGridView.Rows[row].Cells[5].Value = "";
				this.dataGridView.Rows[row].Cells[6].Value = "";
				UpdateRowByStatus(row);
			}
		}
		private void  InitializeInstanceFields()
		{
			if (!Module1.msgBoxTitleTaken)
			{
				MsgBoxTitle = DranoTo.KNSystem.ProductLongTitle;
				Module1.msgBoxTitleTaken = true;
			}
		}
	}
}
