/*
 * Shows the session's documents as a three-column sortable list, with columns for name, file
 * extension and project. Toolbar toggle buttons filter rows by document state, and a text filter
 * matches against names. The parent manager is supplied through setParent, and it must be set
 * before addCommand or Refresh, because both dereference m_sfm. Commands registered with
 * addCommand fill per-action handler slots and tagged context-menu items. Clicks, activation and
 * menu choices then run those commands through the manager against the selected documents' GUIDs.
 * Selection changes are reported back to the manager.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using aaCmdTarget;

namespace SessionFileMgr
{
	[System.Runtime.InteropServices.ComVisible(false)]
	public class DocumentFlatView : System.Windows.Forms.UserControl, ISFMCustomViewNet
	{
		/// <summary>
		/// Every command passed to addCommand, in registration order.
		/// </summary>
		protected System.Collections.ArrayList m_aCommandsBase = new ArrayList();
		/// <summary>
		/// Holds one text sorter per column; it is disposed together with this control in Dispose.
		/// </summary>
		private  ListViewSortManager m_sortMgr;
		/// <summary>
		/// Stays null until setParent runs. addCommand, Refresh and all event handlers call through
		/// it.
		/// </summary>
		protected ISessionFileMgrNet m_sfm  = null;
		public const string PalleteName = "Sessionfiles";
        private System.Windows.Forms.ToolStrip toolStrip1;
        private System.Windows.Forms.ToolStripButton tsbCheckedOut;
        private System.Windows.Forms.ToolStripButton tsbCopiedOut;
        private System.Windows.Forms.ToolStripButton tsbExported;
		private System.Windows.Forms.ContextMenuStrip contextMenu;
		private System.Windows.Forms.Panel panel1;
		private DocumentsListView listViewFiles;
		private System.Windows.Forms.ToolStripButton tsbRefresh;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;

		/// <summary>
		/// Only the first registered command that claims each action fills its slot; later commands
		/// with the same flag never replace it.
		/// </summary>
		private ISFMCommand m_DblClickCmd = null;
		private ISFMCommand m_ClickCmd    = null;
		private ISFMCommand m_ActivateCmd = null;

		/// <summary>
		/// Case-insensitive substring matched against each document name on the next Refresh; an
		/// empty string disables name filtering. setFilter itself does not refresh the list.
		/// </summary>
		private string m_sFilter = "";

		/// <summary>
		/// While the current user id is 0 this stays false, so the toolbar images are reassigned on
		/// every Refresh.
		/// </summary>
		private bool m_bIconsInitialized	= false;
        /// <summary>
        /// Separators are inserted only during the first context-menu opening, so commands added
        /// after that get no separators.
        /// </summary>
        private bool m_bSeparatorsAdded = false;
		private System.ComponentModel.IContainer components = null;

		public DocumentFlatView()
		{
			InitializeComponent();



			// The list starts sorted by the name column in ascending order.
			m_sortMgr = new ListViewSortManager(listViewFiles, 
                                                new Type[] {typeof(ListViewTextSort),		// Name
                                                            typeof(ListViewTextSort),		// Type
                                                            typeof(ListViewTextSort)}, 		// Project
                                                             0,								// Initial column to sort on
                                                             SortOrder.Ascending);			// Initial sort order



            // Matches the toolbar to the control's colour; DocumentFlatView_BackColorChanged keeps
            // the two in sync afterwards.
            toolStrip1.BackColor = this.BackColor;
		}

		public void addCommand(ISFMCommand cmd)
		{
			m_aCommandsBase.Add(cmd);
			// Action flags are tested bitwise, so one command can fill several slots and also
			// appear in the context menu.
			if((cmd.getHandledActions()& HandledActions.ItemClick) == HandledActions.ItemClick && m_ClickCmd == null)
				m_ClickCmd = cmd;
			if((cmd.getHandledActions()& HandledActions.ItemDoubleClick) == HandledActions.ItemDoubleClick && m_DblClickCmd == null)
				m_DblClickCmd = cmd;
			if((cmd.getHandledActions()& HandledActions.ItemActivate) == HandledActions.ItemActivate && m_ActivateCmd == null)
				m_ActivateCmd = cmd;
			if((cmd.getHandledActions()& HandledActions.ContextMenu) == HandledActions.ContextMenu)
			{
				ToolStripItem I = new ToolStripMenuItem();
				I.Text  = cmd.getCmdDisplayName();
                I.Tag = cmd;
                I.Image = m_sfm.getCommandIcon((StdCommandsIds)cmd.getCmdID());
				bool bAdded = false;
				// The new item is placed relative to the first tagged item whose group ID is
				// larger. For example, with groups [1,1,2] and a new group-1 command, the match is
				// at i=2 and the item is inserted at index 1.
				for (int i = 0; i < contextMenu.Items.Count; ++i)
				{
					if(contextMenu.Items[i].Tag != null)
					{
						if((contextMenu.Items[i].Tag as ISFMCommand).getCmdGroupID() > cmd.getCmdGroupID())
						{
							if(i > 0)
								contextMenu.Items.Insert(i-1, I);
							else
								contextMenu.Items.Insert(0, I);
							bAdded = true;
							break;
						}
					}

				}
				// When no existing item has a larger group ID, the command goes to the end of the
				// menu.
				if(!bAdded)
					contextMenu.Items.Add(I);
			}
		}

		#region "ISFMCustomViewNet implementation"

		public string getName()
		{
			return PalleteName;
		}

		public string getDisplayName()
		{
			return LocalizedStrings.SessionFiles;
		}

		public Control getControl()
		{
			return this;
		}

		public void setParent( ISessionFileMgrNet sfmv )
		{
			m_sfm = sfmv;
		}

        public Image getIcon()
        {
            return imageList1.Images["table.png"];
        }

        public void selectDocument(Guid documentID)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public bool supportsPreview()
        {
            return true;
        }

		public bool IsFiltersSupported()
		{
			return true;
		}

		public void setFilter( string sFilter )
		{
			m_sFilter = sFilter;
		}
		#endregion "ISFMCustomViewNet"

		/// <summary>
		/// Runs the chosen command once per selected row, telling the manager each row's position
		/// in the batch. With three rows selected the types are First, InQueue, then Last; a single
		/// row gets CmdSingle.
		/// </summary>
		private void contextMenu_ItemClicked(object sender, System.Windows.Forms.ToolStripItemClickedEventArgs e)
		{
            contextMenu.Hide();
			ISFMCommand cmd = (ISFMCommand)(e.ClickedItem.Tag);
			int index = 0;
			int count = listViewFiles.SelectedItems.Count;
			foreach (ListViewItem item in listViewFiles.SelectedItems)
			{
				CmdExecutionType type = CmdExecutionType.CmdSingle;
				if(count > 1)
				{
					if(index == 0)
						type = CmdExecutionType.CmdFirstInQueue;
					else if(index == count -1)
						type = CmdExecutionType.CmdLastInQueue;
					else
						type = CmdExecutionType.CmdInQueue;
				}
				m_sfm.ExecuteCommand( cmd, ((ISFMDocInfo)item.Tag).DocumentGuid, type );
				index++;
			}
		}

		/// <summary>
		/// Rebuilds every row from the manager's document list. Rows are filtered by state,
		/// duplicate GUID and name filter, then each gets a state icon and a tooltip.
		/// </summary>
		public new void Refresh()
		{
			listViewFiles.SmallImageList = PWImages.getImageList();
			if(!m_bIconsInitialized)
			{
				tsbCheckedOut.Image = PWImages.getImageList().Images["OUT_BY_ME_ITEM"];
				tsbCopiedOut.Image = PWImages.getImageList().Images["DOC_ITEM"];
				tsbExported.Image = PWImages.getImageList().Images["EXPORTED_ITEM"];
				if(NativeMethods.GetCurrentUserId() != 0)
					m_bIconsInitialized = true;
			}

			// A document is kept only when its state shares at least one bit with the flags of the
			// checked toggle buttons.
			DocumentStates filter = DocumentStates.Undefined;
			if (tsbCheckedOut.Checked)
				filter |= DocumentStates.CheckedOut;
			if(tsbCopiedOut.Checked)
				filter |= DocumentStates.CopiedOut;
			if(tsbExported.Checked)
				filter |= DocumentStates.Exported;

			listViewFiles.SuspendLayout();
			listViewFiles.Items.Clear();
			// Tracks GUIDs already shown, so only the first occurrence of each document gets a
			// row.
			Hashtable table = new Hashtable();
			foreach (ISFMDocInfo doc in m_sfm.getDocumentsFiles())
			{
                if(doc == null)
                {
                    continue;
                }
				if((doc.DocumentState & filter) == 0)
				{
					continue;
				}

				//attention: remove duplicated docunments (temporary)
                if(table.Contains(doc.DocumentGuid))
				{
					continue;
				}
				else
					table.Add(doc.DocumentGuid,"");

				ListViewItem item = new ListViewItem();
                item.Tag = doc;
                item.Text = doc.DocumentName;
				// Lower-cased extension without its dot; for example, "Report.DOCX" becomes
				// "docx".
				item.SubItems.Add(System.IO.Path.GetExtension(doc.DocumentFileName).ToLower().Replace(".",""));
				item.SubItems.Add(doc.getProperty("DOC_PROP_PROJ_NAME") as string);
				// The name filter runs after the item is built; items that fail it are simply
				// never added.
				if(m_sFilter != "")
					if(item.Text.IndexOf(m_sFilter, StringComparison.CurrentCultureIgnoreCase) == -1)
					{
						continue;
					}

				// The base icon comes from an exact state match. A CheckedOutByOther bit, or the
				// exact CopiedOut|ReadOnly combination, overrides it. An IsFinalStatus bit
				// overrides everything.
				if(doc.DocumentState == DocumentStates.CheckedOut )
					item.ImageKey = ("OUT_BY_ME_ITEM");
				else if(doc.DocumentState == DocumentStates.CopiedOut )
					item.ImageKey = ("DOC_ITEM");
				else if(doc.DocumentState == DocumentStates.Exported )
					item.ImageKey = ("EXPORTED_ITEM");
				else
					item.ImageKey = ("DOC_ITEM");
				if(((int)doc.DocumentState & (int)DocumentStates.CheckedOutByOther) == (int)DocumentStates.CheckedOutByOther)
					item.ImageKey = ("OUT_BY_ANOTHER_ITEM");
				else if(doc.DocumentState == (DocumentStates.CopiedOut | DocumentStates.ReadOnly))
					item.ImageKey = ("READ_ITEM");
				if(((int)doc.DocumentState & (int)DocumentStates.IsFinalStatus) == (int)DocumentStates.IsFinalStatus)
					item.ImageKey = ("FINAL_STATUS");
		
				// The tooltip collects description, last update and location lines, and only for
				// properties that are present.
				if(doc.getProperty("DOC_PROP_DESC") != null)
					item.ToolTipText += LocalizedStrings.Description + "   " + doc.getProperty("DOC_PROP_DESC") + "\n\r";
				if(doc.getProperty("DOC_PROP_UPDATE_TIME") != null)
					item.ToolTipText += LocalizedStrings.LastUpdate + "   " + doc.getProperty("DOC_PROP_UPDATE_TIME") +"\n\r";
				if(doc.getProperty("MONIKER") != null)
					item.ToolTipText += LocalizedStrings.Location + "   " + doc.getProperty("MONIKER");
				listViewFiles.Items.Add(item);
			}
            // With no rows left, the manager is told explicitly that nothing is selected.
            if (listViewFiles.Items.Count == 0)
            {
                m_sfm.documentSelectedInView(null);
            }

			listViewFiles.ResumeLayout();
            base.Refresh();
		}

		/// <summary>
		/// Cancels the menu when nothing is selected. Otherwise it enables or disables each command
		/// item for the current selection, and on the first opening it inserts group separators.
		/// </summary>
		private void contextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if(listViewFiles.SelectedItems.Count <= 0)
			{
				e.Cancel = true;
				return;
			}

			ISFMDocInfo di = null;
            DocumentStates states = DocumentStates.Undefined;
            // Unites the states of all selected documents. di keeps the first selected document
            // for the category check.
            foreach (ListViewItem item in listViewFiles.SelectedItems)
			{
                states |= (item.Tag as ISFMDocInfo).DocumentState;
				if(di == null)
					di = item.Tag as ISFMDocInfo;
			}

			// Starts at group 1, so no separator is inserted before leading group-1 commands.
			int currGroup = 1;
			for(int i = 0; i < contextMenu.Items.Count; ++i)
			{
				ToolStripItem itm = contextMenu.Items[i];
				if(itm == null)
					continue;
				ISFMCommand cmd = itm.Tag as ISFMCommand;
				if(cmd == null)
					continue;
				//add Separator
				if(!m_bSeparatorsAdded)
				{
					// The insert shifts the command to i+1, so the next pass visits it again. By
					// then currGroup equals its group, so no second separator is added.
					if(currGroup != cmd.getCmdGroupID())
						contextMenu.Items.Insert(i, new ToolStripSeparator() );
				}

				//Set correct state for item
				string sCat  = cmd.SupportedIDCategories();
				// An item is enabled only when all of these hold. Every selected state bit must be
				// among the command's supported states. The manager must enable the command.
				// Multi-selection must be supported when several rows are selected. A required
				// category must be in the first selected document's category IDs.
				if(((int)states & (int)cmd.getSupportedDocumentState()) == (int)states &&
					m_sfm.IsCmdEnabled(cmd) &&
					(cmd.IsMultiSeletionSupported() || listViewFiles.SelectedItems.Count <= 1) &&
					!(di != null &&  sCat != "" && !(m_sfm.getSupportedCategoriesIDs(di.DocumentGuid).Contains(sCat))) )
					itm.Enabled = true;
				else
					itm.Enabled = false;
				//save state
				currGroup = cmd.getCmdGroupID();
			}
			m_bSeparatorsAdded = true;
			return;
        }

		/// <summary>
		/// The click, double-click and activate handlers act only on the first selected row, as a
		/// single execution.
		/// </summary>
		private void listViewFiles_Click(object sender, System.EventArgs e)
		{
			if(listViewFiles.SelectedItems.Count > 0)
			{
				if(m_ClickCmd != null)
					m_sfm.ExecuteCommand( m_ClickCmd,  ((ISFMDocInfo)listViewFiles.SelectedItems[0].Tag).DocumentGuid, CmdExecutionType.CmdSingle );
			}
		}

		private void listViewFiles_DoubleClick(object sender, System.EventArgs e)
		{
			if(listViewFiles.SelectedItems.Count > 0)
			{
				if(m_DblClickCmd != null)
					m_sfm.ExecuteCommand( m_DblClickCmd,  ((ISFMDocInfo)listViewFiles.SelectedItems[0].Tag).DocumentGuid, CmdExecutionType.CmdSingle );
			}
		}

		private void listViewFiles_ItemActivate(object sender, System.EventArgs e)
		{
			if(listViewFiles.SelectedItems.Count > 0)
			{
				if(m_ActivateCmd != null)
					m_sfm.ExecuteCommand( m_ActivateCmd,  ((ISFMDocInfo)listViewFiles.SelectedItems[0].Tag).DocumentGuid, CmdExecutionType.CmdSingle );
			}
		}


		private void tsbRefresh_Click(object sender, System.EventArgs e)
		{
			Refresh();
		}

		private void listViewFiles_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			if(e.KeyCode == Keys.F5)
				Refresh();
		}

		/// <summary>
		/// Reports the document when exactly one row is selected, and null when none is. Multi-row
		/// selections leave the last report unchanged.
		/// </summary>
		private void listViewFiles_ItemSelectionChanged(object sender, System.Windows.Forms.ListViewItemSelectionChangedEventArgs e)
		{
			if(listViewFiles.SelectedItems.Count == 1)
			{
				m_sfm.documentSelectedInView((ISFMDocInfo)listViewFiles.SelectedItems[0].Tag );
			}
			else if (listViewFiles.SelectedItems.Count == 0)
			{
				m_sfm.documentSelectedInView(null);
			}
		}

        private void DocumentFlatView_BackColorChanged(object sender, EventArgs e)
        {
            toolStrip1.BackColor = this.BackColor;
        }

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DocumentFlatView));
            this.contextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.tsbCheckedOut = new System.Windows.Forms.ToolStripButton();
            this.tsbCopiedOut = new System.Windows.Forms.ToolStripButton();
            this.tsbExported = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbRefresh = new System.Windows.Forms.ToolStripButton();
            this.panel1 = new System.Windows.Forms.Panel();
            this.listViewFiles = new SessionFileMgr.DocumentsListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.toolStrip1.SuspendLayout();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenu
            // 
            this.contextMenu.Name = "contextMenu";
            resources.ApplyResources(this.contextMenu, "contextMenu");
            this.contextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenu_Opening);
            this.contextMenu.ItemClicked += new System.Windows.Forms.ToolStripItemClickedEventHandler(this.contextMenu_ItemClicked);
            // 
            // toolStrip1
            // 
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsbCheckedOut,
            this.tsbCopiedOut,
            this.tsbExported,
            this.toolStripSeparator1,
            this.tsbRefresh});
            resources.ApplyResources(this.toolStrip1, "toolStrip1");
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            // 
            // tsbCheckedOut
            // 
            this.tsbCheckedOut.Checked = true;
            this.tsbCheckedOut.CheckOnClick = true;
            this.tsbCheckedOut.CheckState = System.Windows.Forms.CheckState.Checked;
            this.tsbCheckedOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.tsbCheckedOut, "tsbCheckedOut");
            this.tsbCheckedOut.Name = "tsbCheckedOut";
            this.tsbCheckedOut.Click += new System.EventHandler(this.tsbRefresh_Click);
            // 
            // tsbCopiedOut
            // 
            this.tsbCopiedOut.Checked = true;
            this.tsbCopiedOut.CheckOnClick = true;
            this.tsbCopiedOut.CheckState = System.Windows.Forms.CheckState.Checked;
            this.tsbCopiedOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.tsbCopiedOut, "tsbCopiedOut");
            this.tsbCopiedOut.Name = "tsbCopiedOut";
            this.tsbCopiedOut.Click += new System.EventHandler(this.tsbRefresh_Click);
            // 
            // tsbExported
            // 
            this.tsbExported.Checked = true;
            this.tsbExported.CheckOnClick = true;
            this.tsbExported.CheckState = System.Windows.Forms.CheckState.Checked;
            this.tsbExported.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.tsbExported, "tsbExported");
            this.tsbExported.Name = "tsbExported";
            this.tsbExported.Click += new System.EventHandler(this.tsbRefresh_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
            // 
            // tsbRefresh
            // 
            this.tsbRefresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.tsbRefresh, "tsbRefresh");
            this.tsbRefresh.Name = "tsbRefresh";
            this.tsbRefresh.Click += new System.EventHandler(this.tsbRefresh_Click);
            // 
            // panel1
            // 
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Controls.Add(this.listViewFiles);
            this.panel1.Name = "panel1";
            // 
            // listViewFiles
            // 
            this.listViewFiles.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3});
            this.listViewFiles.ContextMenuStrip = this.contextMenu;
            resources.ApplyResources(this.listViewFiles, "listViewFiles");
            this.listViewFiles.HideSelection = false;
            this.listViewFiles.FullRowSelect = true;
            this.listViewFiles.Name = "listViewFiles";
            this.listViewFiles.ShowItemToolTips = true;
            this.listViewFiles.UseCompatibleStateImageBehavior = false;
            this.listViewFiles.View = System.Windows.Forms.View.Details;
            this.listViewFiles.ItemActivate += new System.EventHandler(this.listViewFiles_ItemActivate);
            this.listViewFiles.DoubleClick += new System.EventHandler(this.listViewFiles_DoubleClick);
            this.listViewFiles.KeyDown += new System.Windows.Forms.KeyEventHandler(this.listViewFiles_KeyDown);
            this.listViewFiles.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.listViewFiles_ItemSelectionChanged);
            this.listViewFiles.Click += new System.EventHandler(this.listViewFiles_Click);
            // 
            // columnHeader1
            // 
            resources.ApplyResources(this.columnHeader1, "columnHeader1");
            // 
            // columnHeader2
            // 
            resources.ApplyResources(this.columnHeader2, "columnHeader2");
            // 
            // columnHeader3
            // 
            resources.ApplyResources(this.columnHeader3, "columnHeader3");
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "table.png");
            // 
            // DocumentFlatView
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.toolStrip1);
            this.Controls.Add(this.panel1);
            this.Name = "DocumentFlatView";
            this.BackColorChanged += new System.EventHandler(this.DocumentFlatView_BackColorChanged);
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        /// <summary>
        /// Also releases the sort manager created in the constructor.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                    components.Dispose();

                if (m_sortMgr != null)
                    m_sortMgr.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
