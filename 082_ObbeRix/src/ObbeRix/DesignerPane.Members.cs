using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Windows.Forms;

using DranoTo;
using ObteNix;

namespace ObbeRix
{
    /// <summary>
    /// The designer pane's members whose bodies were native or are missing from the decompiled code: its constructor,
    /// connection to the active data source, the DMS client's selection, opening maps in tabs, the viewer map of the
    /// selected document, printing, and the tab and template handlers.
    /// </summary>
    public partial class DesignerPane
    {
        /// <summary>The pane's controls: the dependency viewer on a tab of the left side; the properties, the block filter
        /// and the search on tabs of the right side.</summary>
        public unsafe DesignerPane()
        {
            InitializeComponent();
            fixed (char* viewer = "txtDependencies", properties = "txtProperties", filter = "txtBlockFilter", search = "txtSearch")
            {
                AddPage(tabControlLeftSide, ObteNix1, viewer);
                AddPage(tabControlRightSide, tabPropertiesHost, properties);
                AddPage(tabControlRightSide, tabBlockFilterHost, filter);
                AddPage(tabControlRightSide, Search1, search);
            }
        }

        /// <summary>Connects the pane's system to the data source; false when there is none.</summary>
        protected unsafe bool SetupConnection(void* hDatasource)
        {
            m_ConnectionFailed = (null == hDatasource) || null == m_knSystem;
            return !m_ConnectionFailed;
        }

        /// <summary>Whether the pane is connected to a data source (the argument is the data source index, 0: active).</summary>
        protected bool IsConnected(int datasourceIndex)
        {
            return !m_ConnectionFailed && null != m_knSystem && m_knSystem.GetClient().IsConnected;
        }

        /// <summary>Enables the tool bar by the current graph's state; with <paramref name="updateSelection"/> the
        /// arrow buttons and back colour follow too.</summary>
        protected void UpdateControlsByState(bool updateSelection)
        {
            ObteNix.ObteNix graph = m_currentObteNix;
            bool hasMap = null != graph && null != graph.DesignMap;
            btnPrint.Enabled = hasMap;
            btnZoomAll.Enabled = hasMap;
            btnZoomWindow.Enabled = hasMap;
            btnZoomActualSize.Enabled = hasMap;
            btnZoomIn.Enabled = hasMap;
            btnZoomOut.Enabled = hasMap;
            btnBirdView.Enabled = hasMap;
            btnBirdView.Checked = hasMap && graph.ShowBirdView;
            btnZoomWindow.Checked = hasMap && EnumSelectMode.SelectZoomWindow == graph.SelectMode;
            btnRefresh.Enabled = IsConnected(0);
            if (updateSelection)
            {
                UpdateArrowBtns();
                UpdateDesignViewBackColor();
            }
        }

        /// <summary>Takes the DMS client's selection (a document of a project); false when the selection is in another
        /// data source than the active one (the client's Open of a map refuses it).</summary>
        protected bool UpdateByPWSelection(string datasource, Int32 projectId, Int32 documentId)
        {
            if (!String.IsNullOrEmpty(m_pwDataSourceName) && !String.IsNullOrEmpty(datasource) &&
                !String.Equals(m_pwDataSourceName, datasource, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }
            m_pwDataSourceName = datasource;
            Guid docGuid = Guid.Empty;
            if (0 < documentId)
            {
                int[] ids = { projectId, documentId };
                Guid[] guids = new Guid[1];
                if (DocumentGuidsByIds(1, ids, guids))
                    docGuid = guids[0];
            }
            m_pwSelDocGuid = (Guid.Empty == docGuid) ? null : (ValueType)docGuid;
            return true;
        }

        [System.Runtime.InteropServices.DllImport("dmscli", EntryPoint = "aaApi_GetDocumentGUIDsByIds")]
        private static extern bool DocumentGuidsByIds(int count, int[] ids, [System.Runtime.InteropServices.Out] Guid[] guids);

        /// <summary>Opens the map of the document selected in the DMS client.</summary>
        protected KNDesignMap OpenExistingDesignMap(bool readOnly)
        {
            if (null == m_pwSelDocGuid)
                return null;
            KNDocument doc = m_knSystem.Repository.GetDocument(((Guid)m_pwSelDocGuid).ToString().ToUpper());
            return (null != doc) ? OpenExistingDesignMap(doc, readOnly) : null;
        }

        /// <summary>Opens the document's map in a tab of its own (or selects the tab that shows it).</summary>
        public KNDesignMap OpenExistingDesignMap(KNDocument doc, bool readOnly)
        {
            if (null == doc)
                return null;
            foreach (TabPage tabPage in tabControlLeftSide.TabPages)
            {
                ObteNix.ObteNix shown = GetGraphControlFromPage(tabPage);
                if (null != shown && null != shown.DesignMap && null != shown.DesignMap.Document && shown.DesignMap.Document.ID == doc.ID)
                {
                    tabControlLeftSide.SelectedTab = tabPage;
                    return shown.DesignMap;
                }
            }
            m_knSystem.Repository.GetLatestVersion(doc, readOnly);
            KNDesignMap designMap = new KNDesignMap();
            if (!designMap.Load(doc))
                return null;
            AddNewKDMTab(doc.DisplayName, designMap.ID, readOnly ? EnumGraphMode.ViewOnlyMode : EnumGraphMode.DesignMode);
            m_currentObteNix.DesignMap = designMap;
            m_currentObteNix.Show(true, false);
            SetupCurrentObteNix();
            UpdateControlsByState();
            return designMap;
        }

        /// <summary>Shows in the viewer the master document (the DMS client's selection, unless the view is locked)
        /// as a block; <paramref name="reload"/> clears what the viewer showed before.</summary>
        protected void AddDocumentDependencies(bool reload)
        {
            if (null == m_dmRef || null == m_knSystem)
                return;
            if (reload)
            {
                ObteNix1.ClearGraph();
                m_dmRef.Nodes.Clear();
            }
            if (null == m_currMaster)
            {
                ObteNix1.Show(true, true);
                return;
            }
            string masterId = ((Guid)m_currMaster).ToString().ToUpper();
            KNDocument doc = m_knSystem.Repository.GetDocument(masterId);
            if (null != doc && null == m_dmRef.Nodes[masterId])
            {
                KNLegacyObject legacyObject = new KNLegacyObject();
                legacyObject.LegacyObjectType = m_legacyType;
                legacyObject.Reference = masterId;
                legacyObject.SetOfflineDocument(doc);

                KNNode node = new KNNode(true);
                node.ShortText = doc.DisplayName;
                node.DisplayText = doc.DisplayName;
                node.OwnerID = KNSystem.UnassignedDBID;
                node.LegacyObject = legacyObject;
                node.LegacyObjectDocRevision = "";
                node.NodeType = ((PWUtil.PWRepository)m_knSystem.Repository).GetRefNodeType();

                KNDesignMapNode dmNode = new KNDesignMapNode(masterId, 0);
                dmNode.KNNode = node;
                dmNode.DesignMap = m_dmRef;
                m_dmRef.Nodes.Add(dmNode);
            }
            ObteNix1.DesignMap = m_dmRef;
            ObteNix1.Show(true, true);
        }

        /// <summary>Prints the current map, fitted into the page's margins.</summary>
        protected void OnPrintPage(object sender, PrintPageEventArgs e)
        {
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null == graph)
                return;
            using (System.Drawing.Imaging.Metafile image = graph.ExportMetafile(true))
            {
                if (null == image)
                    return;
                Rectangle bounds = e.MarginBounds;
                float scale = Math.Min((float)bounds.Width / image.Width, (float)bounds.Height / image.Height);
                e.Graphics.DrawImage(image, bounds.Left, bounds.Top, image.Width * scale, image.Height * scale);
            }
            e.HasMorePages = false;
        }

        /// <summary>Before a tab closes: a changed map of the tab is saved (asked for unless the arguments say
        /// commit); the viewer tab is never closed.</summary>
        protected void OnTabItemClose(object sender, EventArgs e)
        {
            CancellableEventArgs args = e as CancellableEventArgs;
            ObteNix.ObteNix graph = GetGraphControlFromPage(tabControlLeftSide.SelectedTab);
            if (null == graph || graph == ObteNix1)
            {
                if (null != args)
                    args.Cancel = true;
                return;
            }
            if (graph.DesignMapChanged && null != graph.DesignMap && null != graph.DesignMap.Document)
            {
                TabStripActionEventArgsExt ext = e as TabStripActionEventArgsExt;
                bool commit = (null != ext) ? ext.DoCommit
                    : DialogResult.Yes == PWUtil.PWWrapper.ShowMessageBox(MessageBoxButtons.YesNo, "msgSaveKDMChanges", MessageBoxIcon.Question);
                if (commit)
                    CommitKDM(graph);
            }
        }

        /// <summary>Shows the folder of the map of the tab whose menu was opened.</summary>
        protected void OnMainTabMnuOpenFolder(object sender, EventArgs e)
        {
            TabPage tabPage = (TabPage)((MenuItem)sender).Parent.Tag;
            ObteNix.ObteNix graph = GetGraphControlFromPage(tabPage);
            if (null == graph || null == graph.DesignMap || null == graph.DesignMap.Document)
                return;
            string localPath = m_knSystem.Repository.GetDocumentLocalPath(graph.DesignMap.Document);
            if (!String.IsNullOrEmpty(localPath))
                System.Diagnostics.Process.Start(Path.GetDirectoryName(localPath));
        }

        /// <summary>Documents dropped on a map become blocks linked to their documents (the node dropped on, where the
        /// graph took the drop on one, is linked to the document).</summary>
        protected void OnGraphDragDrop(DragEventArgs e, ref KNNode out_node)
        {
            foreach (KNDocument doc in ((PWUtil.PWRepository)m_knSystem.Repository).GetDraggedDocuments())
                AddLinkedDesigBlock(doc, out_node);
        }

        /// <summary>Copies the template's documents into the target project; old document id to new.</summary>
        protected Hashtable CloneTemplateDocuments(ArrayList documents, KNProject targetProject)
        {
            Hashtable idTranslator = new Hashtable();
            string tempDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(tempDir);
            foreach (KNDocument doc in documents)
            {
                string copy = m_knSystem.Repository.GiveOutDocument(doc, tempDir, doc.Name);
                if (null == copy)
                    continue;
                KNDocument newDoc = new KNDocument();
                newDoc.Name = doc.Name;
                newDoc.Path = copy;
                newDoc.KnowledgeStoreID = targetProject.ID;
                if (0 == m_knSystem.Repository.AddDocument(newDoc))
                    idTranslator[doc.ID] = newDoc.ID;
            }
            return idTranslator;
        }

        /// <summary>Saves the viewer's map as a new map document (named and placed through the dialogue).</summary>
        protected void CreateNewDesignMap(KNDesignMap viewerMap)
        {
            KNDesignMap newMap = new KNDialogue().CreateDesignMap(viewerMap.Project, viewerMap.Name);
            if (null == newMap)
                return;
            newMap.AddDesignMap(viewerMap, false, null, false);
            newMap.Save();
            newMap.Commit();
            OpenExistingDesignMap(newMap.Document, false);
        }

        /// <summary>Stops following the DMS client's selection while a document command runs; the previous state.</summary>
        public object LockBtnSyncState()
        {
            bool state = btnSync.Checked;
            btnSync.Checked = true;
            return state;
        }

        public void RestoreBtnSyncState(object state)
        {
            if (state is bool)
                btnSync.Checked = (bool)state;
        }
    }
}
