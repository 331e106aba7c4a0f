/*
 * Keeps a tab of recently and frequently used documents for the session file manager, saved with
 * SOAP serialization to a file under the user's roaming application-data folder. Callers record
 * each use with AddDocument, which only updates a GUID-keyed light table in memory. Refresh joins
 * that table with the host's current document list to build full entries keyed by ODMA ID, with
 * thumbnails, then sorts, filters, shows up to 15 rows and writes the file. Read loads the file
 * once and merges the in-memory counts into it, and Write trims the store to the top entries by
 * usage and by recency before saving. Context-menu commands and clicks pass the selected
 * document's GUID back to the host to execute.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Security.Permissions;
using System.Xml.Serialization;
using System.Runtime.Serialization.Formatters.Soap;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Implementation of recent list tab
    /// </summary>
    [ComVisible(false)]
    public class RecentList : System.Windows.Forms.UserControl, ISFMCustomViewNet, IRecentList
    {
        /// <summary>
        /// Caps the rows shown by Refresh and, in removeTrailItems, the entries kept per ranking,
        /// so the saved file holds at most 30 distinct documents.
        /// </summary>
        private const int MaxItems = 15;

        /// <summary>
        /// Host set through setParent; Refresh, addCommand and the command handlers call it, so
        /// setParent must run before any of them.
        /// </summary>
        private ISessionFileMgrNet m_sfm;
        /// <summary>
        /// Replaced wholesale by Read and by tsbClear_Click, so a reference taken from it earlier
        /// goes stale after those calls.
        /// </summary>
        private RecentDocumentsCollection m_recent = new RecentDocumentsCollection();
        /// <summary>
        /// Holds the commands accepted by addCommand, in the order they arrived.
        /// </summary>
        protected ArrayList m_aCommandsBase = new ArrayList();
        /// <summary>
        /// The first activate-document command added; single-click opening does nothing while this
        /// stays null.
        /// </summary>
        private ISFMCommand m_ClickCmd = null;

        /// <summary>
        /// Matched case-insensitively as a substring of document names in Refresh; an empty filter
        /// shows every entry.
        /// </summary>
        private string m_filter = "";

        private DataComparer m_DataComparer = new DataComparer();
        private UssageComparer m_UssageComparer = new UssageComparer();
        /// <summary>
        /// Null until the Load handler runs; ArrayList.Sort with a null comparer falls back to
        /// DocumentDescr.CompareTo, which orders by GUID.
        /// </summary>
        private IComparer m_CurListSorter = null;

        /// <summary>
        /// File name of settings file 
        /// </summary>
        private const string recentListLocation = @"Bentley\ProjectWise\AutoCADrecentlist";
        private System.Windows.Forms.ContextMenuStrip contextMenu;
    private System.Windows.Forms.ListView listView;
    private System.Windows.Forms.ToolStrip toolStrip;
    private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.ToolStripSplitButton tssSortingMode;
        private System.Windows.Forms.ToolStripMenuItem recentListToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem mostUsedDocumentsToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripButton tsbRefresh;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripButton tsbClear;
        private System.Windows.Forms.ImageList imageList1;
        /// <summary>
        /// Delays single-click opening on systems below OS major version 6, so that a following
        /// double click can take over.
        /// </summary>
        private System.Windows.Forms.Timer itemSelectionTimer;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public RecentList()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
        }

        /// <summary>
        /// Accepts only the activate, copy-out and open commands; any other command is ignored and
        /// never appears in the menu. Each accepted command becomes a menu item tagged with the
        /// command, so contextMenu_ItemClicked can read it back.
        /// </summary>
        public void addCommand(ISFMCommand cmd)
        {
      if (cmd.getCmdID() == (uint)StdCommandsIds.ActivateDoc ||
          cmd.getCmdID() == (uint)StdCommandsIds.CopyOut ||
          cmd.getCmdID() == (uint)StdCommandsIds.Open)
      {
        m_aCommandsBase.Add(cmd);

        // determine the default execute command
        if (cmd.getCmdID() == (uint)StdCommandsIds.ActivateDoc && m_ClickCmd == null)
          m_ClickCmd = cmd;

                ToolStripItem item = new ToolStripMenuItem();
        item.Text = cmd.getCmdDisplayName();
        item.Tag = cmd;
        item.Image = m_sfm.getCommandIcon((StdCommandsIds)cmd.getCmdID());

        // find appropriate location for the command
        bool bAddedAtPos = false;
        // Looks for the first tagged item whose group ID is greater than the new command's and
        // inserts the new item at index i-1 (0 when i is 0); untagged items such as separators are
        // skipped.
        for (int i = 0; i < contextMenu.Items.Count; ++i)
        {
          if (contextMenu.Items[i].Tag != null)
          {
                        if ((contextMenu.Items[i].Tag as ISFMCommand).getCmdGroupID() > cmd.getCmdGroupID())
            {
              if (i > 0)
                contextMenu.Items.Insert(i - 1, item);
              else
                contextMenu.Items.Insert(0, item);
              bAddedAtPos = true;
              break;
            }
          }
        }

        // added at the end
        if (!bAddedAtPos)
          contextMenu.Items.Add(item);
      }
    }

        /// <summary>
        /// Fixed internal key for this view, as opposed to the localized caption returned by
        /// getDisplayName.
        /// </summary>
        public string getName()
        {
            return "Recent";
        }

        public string getDisplayName()
        {
            return LocalizedStrings.RecentDocuments;
        }

        public System.Windows.Forms.Control getControl()
        {
            return this;
        }

        public System.Drawing.Image getIcon()
        {
            // Uses the first image of the designer-loaded list.
            return imageList1.Images[0];
        }
        public void setParent(ISessionFileMgrNet sfmv)
        {
            m_sfm = sfmv;
        }

        public bool IsFiltersSupported()
        {
            return true;
        }

        /// <summary>
        /// Stores the filter and rebuilds the list at once, which also rewrites the settings file.
        /// </summary>
        public void setFilter(string sFilter)
        {
            m_filter = sFilter;
            this.Refresh();
        }
        
        public void selectDocument(Guid documentID)
        {
            // this command is not applicable
        }

        /// <summary>
        /// Hides Control.Refresh rather than overriding it, so a call made through a Control-typed
        /// reference only repaints. Loads the file if not yet loaded, upgrades each open document
        /// that has a light entry to a full entry, sorts with the current comparer, applies the
        /// filter, shows up to MaxItems rows, then saves.
        /// </summary>
        public new void Refresh()
        {
            if (!m_recent.IsDeserialized)
                Read();

            // Both are cleared together because rows find their images by key in imageList, and
            // stale images would keep old keys.
            imageList.Images.Clear();
            listView.Items.Clear();

            // Only documents the host currently reports that also have a light entry are added or
            // updated; a remembered entry whose document is not open keeps its stored data.
            foreach (ISFMDocInfo docinfo in m_sfm.getDocumentsFiles())
            {
                if (docinfo == null)
                    continue;

                if (m_recent.m_hLightDocuments.Contains(docinfo.DocumentGuid))
                {
                    DocumentDescrLight ddlight = (m_recent.m_hLightDocuments[docinfo.DocumentGuid] as DocumentDescrLight);
                    m_recent.AddOdmaDocument(ddlight.DocumentODMAID, docinfo, ddlight);
                }
            }

            // DocumentsList returns a fresh ArrayList, so sorting it does not reorder the stored
            // table.
            ArrayList dds = m_recent.DocumentsList();
            dds.Sort(m_CurListSorter);

            // Counts only rows that pass the filter, so a filter still yields up to MaxItems
            // matches.
            int cnt = 0;
            foreach (DocumentDescr dd in dds)
            {
              if (m_filter.Length > 0  
                 && dd.DocumentName.IndexOf(m_filter, StringComparison.CurrentCultureIgnoreCase) == -1)
              {
                continue;
              }

                // Thumbnails are registered under the document's last path, which is also the
                // image key of the row below; drawing failures are swallowed, so the document is
                // still listed without a picture.
                try
                {
                    if (dd.DocumentThumbnail != null)
                    {
                        if (dd.DocumentThumbnail.Size != imageList.ImageSize)
                        {
                            // A thumbnail of another size is drawn unscaled onto a blank bitmap of
                            // the list's size. The same offset, from the width and the thumbnail
                            // height, is used for x and y, so for example a 128-pixel list and a
                            // 100-pixel thumbnail give 64 - 50 - 1 = 13.
                            Bitmap pic = new Bitmap(imageList.ImageSize.Width, imageList.ImageSize.Height);
                            Graphics gr = System.Drawing.Graphics.FromImage(pic);
                            int offsetCoord = imageList.ImageSize.Width / 2 - dd.DocumentThumbnail.Size.Height / 2 - 1;
                            gr.DrawImageUnscaled(dd.DocumentThumbnail, new Rectangle(offsetCoord, offsetCoord, dd.DocumentThumbnail.Size.Width, dd.DocumentThumbnail.Size.Height));
                            // Draws a one-pixel border in the control colour along the outer edge
                            // of the bitmap.
                            gr.DrawRectangle(new Pen(SystemColors.Control), 0, 0, imageList.ImageSize.Width - 1, imageList.ImageSize.Height - 1);
                            imageList.Images.Add(dd.DocumentLastPath, pic);
                        }
                        else
                        {
                            // When the sizes match, the border is drawn straight onto the stored
                            // thumbnail, so the saved image carries it too.
                            Graphics gr = System.Drawing.Graphics.FromImage(dd.DocumentThumbnail);
                            gr.DrawRectangle(new Pen(SystemColors.Control), 0, 0, imageList.ImageSize.Width - 1, imageList.ImageSize.Height - 1);
                            imageList.Images.Add(dd.DocumentLastPath, dd.DocumentThumbnail);
                        }
                    }
                }
                catch
                { }

        // Added whether or not a thumbnail was registered; the tag carries the full entry so the
        // click and menu handlers can read its GUID.
        System.Windows.Forms.ListViewItem lvi = new System.Windows.Forms.ListViewItem(dd.DocumentName, dd.DocumentLastPath);
                lvi.Tag = dd;
                lvi.ToolTipText = dd.DocumentMoniker + "\n" + LocalizedStrings.LastUsage + " " + dd.LastUsed;
                listView.Items.Add(lvi);

                // Stops after MaxItems shown rows; the rest stay stored until Write trims them.
                if (++cnt >= MaxItems)
                    break;
            }
            // Saves after every rebuild, so filter, sort and refresh clicks all rewrite the
            // settings file.
            Write();
        }

        /// <summary>
        /// Create a name of settings file
        /// </summary>
        /// <returns></returns>
        public string getSettingsFileLocation()
        {
            // Resolves against the user's roaming application-data folder; the relative part is a
            // constant, so every instance shares one file.
            string appDir = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
            return System.IO.Path.Combine(appDir, recentListLocation);
        }

        /// <summary>
        /// Read saved settings
        /// </summary>
        public void Read()
        {
            // Runs at most once per collection; later calls return at once.
            if (m_recent.IsDeserialized)
                return;

            try
            {
                // FileMode.Open throws when the file is absent, which lands in the catch and
                // starts an empty list.
                System.IO.FileStream fs = System.IO.File.Open(getSettingsFileLocation(), System.IO.FileMode.Open);
                SoapFormatter sf = new SoapFormatter();
                sf.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;

                // Keeps the light entries recorded before loading, because assigning the
                // deserialized collection below replaces the table that holds them.
                Hashtable hLightDocuments = m_recent.m_hLightDocuments;
                // SoapFormatter runs no constructors or field initializers and m_hLightDocuments
                // is NonSerialized, so the loaded object has no light table until InitLightList
                // builds one from the stored full entries.
                m_recent = (sf.Deserialize(fs) as RecentDocumentsCollection);
                fs.Close();

                m_recent.InitLightList();
                
                // Merges earlier in-memory uses into the loaded data: counts are added and the
                // in-memory time wins. For example, a stored count of 4 plus 2 uses recorded
                // before loading gives 6.
                foreach (DocumentDescrLight DocumentDescrLight in hLightDocuments.Values)
                {
                    if (m_recent.m_hLightDocuments.Contains(DocumentDescrLight.DocumentGuid))
                    { 
                        DocumentDescrLight new_dd = (m_recent.m_hLightDocuments[DocumentDescrLight.DocumentGuid] as DocumentDescrLight);
                        new_dd.UssageCount += DocumentDescrLight.UssageCount;
                        new_dd.LastUsed = DocumentDescrLight.LastUsed;
                    }
                    else
                        m_recent.m_hLightDocuments.Add(DocumentDescrLight.DocumentGuid, DocumentDescrLight);
                }
            }
            catch
            {
                // an expception may happen by a different reason. 
                // do not show any error message, because ProjectWise not ready for such logic

                // rebuild saved list cache 
                m_recent = new RecentDocumentsCollection();
            }

            // Set even after a failed load, so Refresh and Write do not retry reading and the next
            // Write overwrites the file; in that path the light entries recorded before loading
            // are dropped as well.
            m_recent.IsDeserialized = true;
        }

        /// <summary>
        /// Save list to setting file
        /// </summary>
        public void Write()
        {
            try
            {
                // Loads first so a save never replaces stored history that has not been merged in.
                if (!m_recent.IsDeserialized)
                    Read();

                // Trims before saving, so the file holds only the ranked survivors.
                removeTrailItems();

                // File.Create truncates an existing file; any failure, including a missing folder,
                // is ignored and nothing is saved.
                System.IO.FileStream fs = System.IO.File.Create(getSettingsFileLocation());
                SoapFormatter sf = new SoapFormatter();
                sf.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                sf.Serialize(fs, m_recent);
                fs.Close();
            }
            catch
            { }
        }

        // we are adding new document 
        public void AddDocument(Guid guid, string sODMAID)
        {
            if (m_recent.m_hLightDocuments.Contains(guid))
            {
                DocumentDescrLight dd = (m_recent.m_hLightDocuments[guid] as DocumentDescrLight);
                dd.DocumentGuid = guid;
                dd.DocumentODMAID = sODMAID;
                dd.LastUsed = DateTime.Now;
                dd.UssageCount++;
            }
            else
            {
                DocumentDescrLight dd = new DocumentDescrLight();
                dd.DocumentGuid = guid;
                dd.DocumentODMAID = sODMAID;
                dd.LastUsed = DateTime.Now;
                dd.UssageCount = 1;

                m_recent.m_hLightDocuments.Add(guid, dd);
            }
        }
       
        /// <summary>
        /// Returns an empty string for an unknown GUID.
        /// </summary>
        public string getDocumentODMAID(Guid guid)
        {
            if (m_recent.m_hLightDocuments.Contains(guid))
                return (m_recent.m_hLightDocuments[guid] as DocumentDescrLight).DocumentODMAID;
            else
                return "";
        }

        /// <summary>
        /// Reports the same fixed MIME type for every known GUID and an empty string for an unknown
        /// one.
        /// </summary>
        public string getDocumentMIMEtype(Guid guid)
        {
            if (m_recent.m_hLightDocuments.Contains(guid))
                return "image/vnd.dwg";
            else
                return "";
        }
    
        /// <summary>
        /// An unknown GUID gives an empty ODMA ID, which matches no stored entry, so only the
        /// rebuild below takes effect.
        /// </summary>
        public void UpdateDocumentPreview(Guid documentID)
        {
            string sODMAID = getDocumentODMAID(documentID);
            m_recent.UpdateDocumentPreview(sODMAID);

            Refresh();
        }

        public bool supportsPreview()
        {
            return false;
        }

        /// <summary>
        /// Runs the clicked item's command once per selected row. With several rows the host is
        /// told each call's place in the batch, so three rows go first, in queue, last; one row is
        /// sent as a single command, the usual case since the designer sets MultiSelect to false.
        /// </summary>
        private void contextMenu_ItemClicked(object sender, System.Windows.Forms.ToolStripItemClickedEventArgs e)
        {
            contextMenu.Hide();
            ISFMCommand isfmCmd = (ISFMCommand)e.ClickedItem.Tag;
            int cntExecuted = 0;
            int cntTotal = listView.SelectedItems.Count;
            foreach (ListViewItem lvi in listView.SelectedItems)
            {
                CmdExecutionType execType = CmdExecutionType.CmdSingle;
                if (cntTotal > 1)
                {
                    // the next commands are required to be executed in order they appear. 
                    // to achieve that need to explicitely allocate position of command in list
                    if (cntExecuted == 0)
                        execType = CmdExecutionType.CmdFirstInQueue;
                    else if (cntExecuted == cntTotal - 1)
                        execType = CmdExecutionType.CmdLastInQueue;
                    else
                        execType = CmdExecutionType.CmdInQueue;
                }

                m_sfm.ExecuteCommand(isfmCmd, ((DocumentDescr)lvi.Tag).DocumentGUID, execType);

                cntExecuted++;
            }
        }

        /// <summary>
        /// Cancelling keeps the menu from opening with nothing selected, so contextMenu_ItemClicked
        /// never runs on an empty selection.
        /// </summary>
        private void contextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // nothings selected - no need to show context menu
            if (listView.SelectedItems.Count <= 0)
            {
                e.Cancel = true;
            }
        }
        
        /// <summary>
        /// Opens only the first selected row with the command chosen in addCommand, and does
        /// nothing before such a command exists.
        /// </summary>
        private void OpenSelectedDocument()
        {
            if (listView.SelectedItems.Count > 0 && m_ClickCmd != null)
                m_sfm.ExecuteCommand(m_ClickCmd, ((DocumentDescr)listView.SelectedItems[0].Tag).DocumentGUID, CmdExecutionType.CmdSingle);
        }

        /// <summary>
        /// At OS major version 6 or later a left single click opens at once; on older systems it
        /// starts the timer, and its tick or a double click opens the document.
        /// </summary>
        private void listView_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left)
                return;

            if (System.Environment.OSVersion.Version.Major >= 6)
                OpenSelectedDocument();
            else
                itemSelectionTimer.Start();
        }

        /// <summary>
        /// Stopped first so one click opens the document once instead of on every tick.
        /// </summary>
        private void itemSelectionTimer_Tick(object sender, EventArgs e)
        {
            itemSelectionTimer.Stop();
            OpenSelectedDocument();
        }

        /// <summary>
        /// Acts only below major version 6, where it cancels the pending timer and opens straight
        /// away, so a double click opens once instead of twice.
        /// </summary>
        private void listView_MouseDoubleClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (System.Environment.OSVersion.Version.Major >= 6)
                return;

            if (e.Button != MouseButtons.Left)
                return;

            itemSelectionTimer.Stop();
            OpenSelectedDocument();
        }

        /// <summary>
        /// Switches to newest-first order, updates the check marks and the split button's caption,
        /// and rebuilds the list.
        /// </summary>
        private void recentListToolStripMenuItem_Click(object sender, EventArgs e)
        {
            m_CurListSorter = m_DataComparer;
            this.recentListToolStripMenuItem.Checked = true;
            this.mostUsedDocumentsToolStripMenuItem.Checked = false;
            this.tssSortingMode.Text = this.recentListToolStripMenuItem.Text;
            this.Refresh();
        }

        /// <summary>
        /// Switches to most-used order with the same steps as the recent-list handler.
        /// </summary>
        private void mostUsedDocumentsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            m_CurListSorter = m_UssageComparer;
            this.recentListToolStripMenuItem.Checked = false;
            this.mostUsedDocumentsToolStripMenuItem.Checked = true;
            this.tssSortingMode.Text = this.mostUsedDocumentsToolStripMenuItem.Text;
            this.Refresh();
        }

        /// <summary>
        /// Keeps the union of the MaxItems most used and MaxItems most recent entries and removes
        /// the rest, so at most 30 remain. A document opened 50 times a month ago survives on usage
        /// even after 15 newer ones push it out of the recent ranking.
        /// </summary>
        private void removeTrailItems()
        {
            ArrayList odmaList = new ArrayList();
            // get most used 
            ArrayList dds = m_recent.DocumentsList().Clone() as ArrayList;
            dds.Sort(m_UssageComparer);

            int cnt = 0;
            foreach (DocumentDescr dd in dds)
            {
                odmaList.Add(dd.DocumentODMAID);
                if (++cnt >= MaxItems)
                    break;
            }

            // get recent
            ArrayList dds1 = m_recent.DocumentsList().Clone() as ArrayList;
            dds1.Sort(m_DataComparer);
            cnt = 0;
            foreach (DocumentDescr dd in dds1)
            {
                // An entry in both rankings is added twice; RemoveAllExpect only tests membership,
                // so the duplicate has no effect.
                odmaList.Add(dd.DocumentODMAID);
                if (++cnt >= MaxItems)
                    break;
            }
                
            m_recent.RemoveAllExpect(odmaList);
        }

        /// <summary>
        /// After a Yes answer, replaces the store with an empty one flagged as loaded, so Refresh
        /// does not read the old file back and its Write saves the empty list.
        /// </summary>
        private void tsbClear_Click(object sender, EventArgs e)
        {
            if (DialogResult.Yes == MessageBox.Show(LocalizedStrings.RecenListClearConfirm, LocalizedStrings.Confirmation, MessageBoxButtons.YesNo))
            {
                m_recent = new RecentDocumentsCollection();
                m_recent.IsDeserialized = true;

                Refresh();
            }
        }

        private void tsbRefresh_Click(object sender, EventArgs e)
        {
            Refresh();
        }

        /// <summary>
        /// Clicking the split button toggles the order; anything other than most-used, including
        /// the initial null, switches to most used.
        /// </summary>
        private void tssSortingMode_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (m_CurListSorter == m_UssageComparer)
            {
                m_CurListSorter = m_DataComparer;
                this.recentListToolStripMenuItem.Checked = true;
                this.mostUsedDocumentsToolStripMenuItem.Checked = false;
                this.tssSortingMode.Text = this.recentListToolStripMenuItem.Text;
            }
            else
            {
                m_CurListSorter = m_UssageComparer;
                this.recentListToolStripMenuItem.Checked = false;
                this.mostUsedDocumentsToolStripMenuItem.Checked = true;
                this.tssSortingMode.Text = this.mostUsedDocumentsToolStripMenuItem.Text;
            }
            this.Refresh();
        }

        /// <summary>
        /// Loads the saved list and selects newest-first order; the view itself is not rebuilt
        /// until the first Refresh.
        /// </summary>
        private void RecentList_Load(object sender, EventArgs e)
        {
            Read();
            m_CurListSorter = m_DataComparer;
            this.recentListToolStripMenuItem.Checked = true;
            this.mostUsedDocumentsToolStripMenuItem.Checked = false;
            this.tssSortingMode.Text = this.recentListToolStripMenuItem.Text;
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

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RecentList));
            this.contextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.listView = new System.Windows.Forms.ListView();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.toolStrip = new System.Windows.Forms.ToolStrip();
            this.tssSortingMode = new System.Windows.Forms.ToolStripSplitButton();
            this.recentListToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.mostUsedDocumentsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbRefresh = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbClear = new System.Windows.Forms.ToolStripButton();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.itemSelectionTimer = new System.Windows.Forms.Timer(this.components);
            this.toolStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenu
            // 
            this.contextMenu.Name = "contextMenu";
            resources.ApplyResources(this.contextMenu, "contextMenu");
            this.contextMenu.ItemClicked += new System.Windows.Forms.ToolStripItemClickedEventHandler(this.contextMenu_ItemClicked);
            this.contextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenu_Opening);
            // 
            // listView
            // 
            this.listView.Activation = System.Windows.Forms.ItemActivation.OneClick;
            this.listView.ContextMenuStrip = this.contextMenu;
            resources.ApplyResources(this.listView, "listView");
            this.listView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.listView.HotTracking = true;
            this.listView.HoverSelection = true;
            this.listView.LargeImageList = this.imageList;
            this.listView.MultiSelect = false;
            this.listView.Name = "listView";
            this.listView.ShowItemToolTips = true;
            this.listView.UseCompatibleStateImageBehavior = false;
            this.listView.MouseClick += new System.Windows.Forms.MouseEventHandler(this.listView_MouseClick);
            this.listView.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.listView_MouseDoubleClick);
            // 
            // imageList
            // 
            this.imageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            resources.ApplyResources(this.imageList, "imageList");
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // toolStrip
            // 
            this.toolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tssSortingMode,
            this.toolStripSeparator1,
            this.tsbRefresh,
            this.toolStripSeparator2,
            this.tsbClear});
            resources.ApplyResources(this.toolStrip, "toolStrip");
            this.toolStrip.Name = "toolStrip";
            this.toolStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            // 
            // tssSortingMode
            // 
            this.tssSortingMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.tssSortingMode.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.recentListToolStripMenuItem,
            this.mostUsedDocumentsToolStripMenuItem});
            resources.ApplyResources(this.tssSortingMode, "tssSortingMode");
            this.tssSortingMode.Name = "tssSortingMode";
            this.tssSortingMode.MouseUp += new System.Windows.Forms.MouseEventHandler(this.tssSortingMode_MouseUp);
            // 
            // recentListToolStripMenuItem
            // 
            this.recentListToolStripMenuItem.Name = "recentListToolStripMenuItem";
            resources.ApplyResources(this.recentListToolStripMenuItem, "recentListToolStripMenuItem");
            this.recentListToolStripMenuItem.Click += new System.EventHandler(this.recentListToolStripMenuItem_Click);
            // 
            // mostUsedDocumentsToolStripMenuItem
            // 
            this.mostUsedDocumentsToolStripMenuItem.Name = "mostUsedDocumentsToolStripMenuItem";
            resources.ApplyResources(this.mostUsedDocumentsToolStripMenuItem, "mostUsedDocumentsToolStripMenuItem");
            this.mostUsedDocumentsToolStripMenuItem.Click += new System.EventHandler(this.mostUsedDocumentsToolStripMenuItem_Click);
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
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
            // 
            // tsbClear
            // 
            this.tsbClear.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.tsbClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.tsbClear, "tsbClear");
            this.tsbClear.Name = "tsbClear";
            this.tsbClear.Click += new System.EventHandler(this.tsbClear_Click);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "index.png");
            // 
            // itemSelectionTimer
            // 
            this.itemSelectionTimer.Interval = 400;
            this.itemSelectionTimer.Tick += new System.EventHandler(this.itemSelectionTimer_Tick);
            // 
            // RecentList
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.listView);
            this.Controls.Add(this.toolStrip);
            this.Name = "RecentList";
            this.Load += new System.EventHandler(this.RecentList_Load);
            this.toolStrip.ResumeLayout(false);
            this.toolStrip.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
	}

    /// <summary>
    /// Object that is used to save recent list to disk
    /// </summary>
    [Serializable]
    [ComVisible(false)]
    public class DocumentDescr : IComparable
    {
        public string DocumentName;
        public string DocumentODMAID;
        public string DocumentMoniker;
        public Guid DocumentGUID;
        /// <summary>
        /// Lower-cased full path; also the image key linking the row to its thumbnail.
        /// </summary>
        public string DocumentLastPath;
        /// <summary>
        /// Serialized with the entry, so the saved file carries the picture.
        /// </summary>
        public Image DocumentThumbnail;
        public DateTime LastUsed;
        public int UssageCount;
        public int HistoryPosition;

        // Implement sorting by Document Guid
        public int CompareTo( object obj)
        {
            // Ordering by GUID applies when no comparer is set; any other object compares as
            // equal.
            DocumentDescr objDocumentDescr = obj as DocumentDescr;
            if (objDocumentDescr == null)
                return 0;
                return this.DocumentGUID.CompareTo(objDocumentDescr.DocumentGUID); 
        }
    }

    /// <summary>
    /// Short in-memory description of a used document
    /// </summary>
    [ComVisible(false)]
    public class DocumentDescrLight
    {
        public string DocumentODMAID;
        /// <summary>
        /// Key of the collection's light table.
        /// </summary>
        public Guid DocumentGuid;
        public int UssageCount;
        public DateTime LastUsed;
    }

    /// <summary>
    /// Help class for sorting recent list by time of last time used
    /// </summary>
    [ComVisible(false)] 
    public class DataComparer : IComparer
    {
        /// <summary>
        /// Arguments are swapped so the later LastUsed sorts first; anything that is not an entry
        /// compares as equal.
        /// </summary>
        public int Compare( Object lhs, Object rhs) 
        {
            DocumentDescr ddLhs = lhs as DocumentDescr;
            DocumentDescr ddRhs = rhs as DocumentDescr;
            if (ddLhs == null || ddRhs == null)
                return 0;
            return DateTime.Compare(ddRhs.LastUsed, ddLhs.LastUsed); 
        }                              
    }

    /// <summary>
    /// Help class for sorting recent by the number of time document opened
    /// </summary>
    [ComVisible(false)] 
    public class UssageComparer : IComparer
    {
        /// <summary>
        /// Higher usage count sorts first, and equal counts fall back to newest first. For example
        /// counts 5 and 5 order by time, while 7 comes before 5 whatever the dates.
        /// </summary>
        public int Compare( Object lhs, Object rhs) 
        {
            DocumentDescr ddLhs = lhs as DocumentDescr;
            DocumentDescr ddRhs = rhs as DocumentDescr;
            if (ddLhs == null || ddRhs == null)
                return 0;

            if (ddRhs.UssageCount == ddLhs.UssageCount)
                return DateTime.Compare(ddRhs.LastUsed, ddLhs.LastUsed); 

            return ddRhs.UssageCount.CompareTo(ddLhs.UssageCount);
        }                              
    }

    /// <summary>
    /// Recent document collection that is serialized to disk
    /// </summary>
    [Serializable]
    [ComVisible(false)]
    public class RecentDocumentsCollection
    {
        /// <summary>
        /// Private field of a serializable class, so it is written to the file and restored on
        /// load.
        /// </summary>
        private bool m_bIsDeserialized = false;
        public bool IsDeserialized
        { 
            get
            {
                return m_bIsDeserialized; 
            }
            set
            {
                m_bIsDeserialized = value;
            }
        }

        /// <summary>
        /// Full entries keyed by ODMA ID; the only table that reaches the file.
        /// </summary>
        private Hashtable m_hDocuments = new Hashtable();
        /// <summary>
        /// Light entries keyed by GUID and not saved; null right after deserialization until
        /// InitLightList runs.
        /// </summary>
        [NonSerialized]
        public Hashtable m_hLightDocuments = new Hashtable();

        /// <summary>
        /// Builds or updates the full entry for an open document, copying the count and time from
        /// its light entry. The path is rebuilt from the directory property and file name, made
        /// absolute and lower-cased so the comparison below ignores case.
        /// </summary>
        public void AddOdmaDocument(string sODMAID, ISFMDocInfo docinfo, DocumentDescrLight ddlight)
        {
            string lastPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(docinfo.getProperty("CHKLOC_PROP_DIRECTORY") as string, docinfo.DocumentFileName)).ToLower();
            if (m_hDocuments.Contains(sODMAID))
            {
                DocumentDescr dd = (m_hDocuments[sODMAID] as DocumentDescr);

                // The preview is fetched again only when the path changed or more than one whole
                // day passed: TimeSpan.Days truncates, so 36 hours gives 1 and keeps the old
                // thumbnail while 50 hours gives 2 and reloads it. The span uses the stored time,
                // before LastUsed is overwritten below.
                TimeSpan spanUsed = DateTime.Now - dd.LastUsed;
                if (System.IO.Path.GetFullPath(dd.DocumentLastPath).ToLower() != lastPath || spanUsed.Days > 1)
                {
                    // The returned image is cloned so the entry holds its own copy; a null result
                    // keeps the previous thumbnail while the path is still updated.
                    Image img = SFMFactory.getSFMnet().getPreview(lastPath, true, new Size(100, 100));
                    if (img != null)
                        dd.DocumentThumbnail = img.Clone() as Image;

                    dd.DocumentLastPath = lastPath;
                }
                dd.DocumentGUID = docinfo.DocumentGuid;
                dd.DocumentODMAID = sODMAID;
                dd.DocumentName = docinfo.DocumentName;
                dd.UssageCount = ddlight.UssageCount;
                dd.LastUsed = ddlight.LastUsed;
                dd.DocumentMoniker = docinfo.getProperty("MONIKER") as string;
            }
            else
            {
                // A new entry asks for a preview at once; if none comes back it is stored without
                // a thumbnail.
                DocumentDescr dd = new DocumentDescr();
                dd.DocumentODMAID = sODMAID;
                Image img = SFMFactory.getSFMnet().getPreview(lastPath, true, new Size(100, 100));
                if (img != null)
                    dd.DocumentThumbnail = img.Clone() as Image;

                dd.DocumentGUID = docinfo.DocumentGuid;
                dd.DocumentODMAID = sODMAID;
                dd.DocumentLastPath = lastPath;
                dd.DocumentName = docinfo.DocumentName;
                dd.UssageCount = ddlight.UssageCount;
                dd.LastUsed = ddlight.LastUsed;
                dd.DocumentMoniker = docinfo.getProperty("MONIKER") as string;
                
                m_hDocuments.Add(sODMAID, dd);
            }
        }

        /// <summary>
        /// Returns a new list on each call, so callers may sort it freely.
        /// </summary>
        public ArrayList DocumentsList()
        {
            return new ArrayList(m_hDocuments.Values);
        }

        /// <summary>
        /// Rebuilds the GUID-keyed light table from the stored entries, creating it when
        /// deserialization left it null. Hashtable.Add throws if two stored entries share a GUID,
        /// which Read's catch turns into an empty list.
        /// </summary>
        public void InitLightList()
        {
            if (m_hLightDocuments == null)
                m_hLightDocuments = new Hashtable();
            else
                m_hLightDocuments.Clear();

            foreach (DocumentDescr dd in m_hDocuments.Values)
            {
                DocumentDescrLight ddlight = new DocumentDescrLight();
                ddlight.DocumentGuid = dd.DocumentGUID;
                ddlight.DocumentODMAID = dd.DocumentODMAID;
                ddlight.LastUsed = dd.LastUsed;
                ddlight.UssageCount = dd.UssageCount;
                m_hLightDocuments.Add(ddlight.DocumentGuid, ddlight);
            }
        }

        /// <summary>
        /// Keys are gathered first and removed afterwards because changing a Hashtable while
        /// enumerating it makes the enumerator throw.
        /// </summary>
        public void RemoveAllExpect(System.Collections.ArrayList docstoleave)
        {
            System.Collections.ArrayList arrToDelete = new System.Collections.ArrayList();
            
            foreach (string keyODMA in m_hDocuments.Keys)
            {
                if (!docstoleave.Contains(keyODMA))
                    arrToDelete.Add(keyODMA);
            }

            foreach (string sODMAID in arrToDelete)
                m_hDocuments.Remove(sODMAID);
        }

        /// <summary>
        /// Reloads the thumbnail from the stored path; an unknown ID or a null preview leaves the
        /// entry unchanged.
        /// </summary>
        public void UpdateDocumentPreview(string sODMAID)
        {
            if (m_hDocuments.Contains(sODMAID))
            {
                DocumentDescr dd = (m_hDocuments[sODMAID] as DocumentDescr);
                Image img = SFMFactory.getSFMnet().getPreview(dd.DocumentLastPath, true, new Size(100, 100));
                if (img != null)
                    dd.DocumentThumbnail = img.Clone() as Image;
            }
        }
    }
}
