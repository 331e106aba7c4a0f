/*
 * Hosts a toolbar above a split container whose left tab control holds dependency-graph controls,
 * and routes each button, menu item, timer tick and graph event to handlers that act on
 * m_currentObteNix, the graph currently in use. OnFormLoad must run first: it creates the
 * KNSystem, the reference map m_dmRef and the logical document, makes the built-in ObteNix1 the
 * current graph, and starts the one-second timer if the connection can be set up. OnSelTabChanged
 * calls SetupCurrentObteNix, which re-points the block filter, search control, node cache watch
 * and property page at the graph on the selected tab. Events flow both ways: blocks hidden or
 * selected in the block filter reach the graph, and ObteNix1 reports hidden-block changes back to
 * the filter. Changed maps are saved through CommitKDM, which the timer, the tab menu and callers
 * use. Deleting maps is a two-step exchange in which PrepareDeleteMapFiles validates and stores
 * ids, and HandleDeleteMapFiles removes them and clears that state.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Deployment;
using System.Web.Services;
using System.Xml.XPath;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Runtime.InteropServices;
using System.Security;
using System.Resources;

using DranoTo;
using ObteNix;

using DmWpfControls;
using System.Linq;

namespace ObbeRix {
    /// <summary>
    /// DesignerPane
    /// </summary>
    /// 
    public partial class DesignerPane : System.Windows.Forms.UserControl {
        #region Controls

        internal System.Windows.Forms.ToolStrip ToolStrip1;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator1;
        internal System.Windows.Forms.ToolStripButton btnLeft;
        internal System.Windows.Forms.ToolStripButton btnRight;
        internal System.Windows.Forms.ToolStripButton btnUp;
        internal System.Windows.Forms.ToolStripButton btnDown;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator2;
        internal System.Windows.Forms.ToolStripButton btnZoomAll;
        internal System.Windows.Forms.ToolStripButton btnZoomWindow;
        internal System.Windows.Forms.ToolStripButton btnZoomActualSize;
        internal System.Windows.Forms.ToolStripButton btnZoomIn;
        internal System.Windows.Forms.ToolStripButton btnZoomOut;
        internal System.Windows.Forms.ToolStripButton btnBirdView;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator3;
        internal System.Windows.Forms.ToolStripButton btnRefresh;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator4;
        internal System.Windows.Forms.ToolStripDropDownButton btnSetup;
        internal System.Windows.Forms.ToolStripMenuItem mnuWindowPos;
        /// <summary>
        /// WPF property page shown through tabPropertiesHost. The selection, update and tab
        /// handlers clear or refill its ActiveNode, and it receives node data only while its
        /// Visible is true.
        /// </summary>
        internal DmWpfControls.PropertyTabControl KnNodePropertyPage1;
        internal DranoTo.Search Search1;
        /// <summary>
        /// Windows Forms hosts for the WPF property page and block filter; each one fills its
        /// parent and holds a single WPF control as its Child.
        /// </summary>
        internal System.Windows.Forms.Integration.ElementHost tabPropertiesHost;
        internal System.Windows.Forms.Integration.ElementHost tabBlockFilterHost;
        /// <summary>
        /// Built-in viewer graph created in InitializeComponent. Several handlers compare the
        /// selected tab's graph with it to decide whether to rebuild document dependencies rather
        /// than treat the tab as an opened map.
        /// </summary>
        protected ObteNix.ObteNix ObteNix1;
        private System.Windows.Forms.ToolStripSeparator designSeparator;
        private System.Windows.Forms.ToolStripMenuItem mnuFloating;
        private System.Windows.Forms.ToolStripMenuItem mnuDocked;
        /// <summary>
        /// WPF block filter whose hide, show, select, depth and relation events drive the current
        /// graph; SetupCurrentObteNix re-initializes it for each graph.
        /// </summary>
        private DmWpfControls.BlockFilterTabControl blockFilter2;
        private System.Windows.Forms.ToolStripButton btnSync;
        private System.Windows.Forms.ToolStripButton btnPrint;
        /// <summary>
        /// Ticks every 1000 ms once SetupSystem succeeds and drives the auto-save counter in
        /// OnTimerTick. It is created with components, so ReleaseResources disposes it.
        /// </summary>
        private System.Windows.Forms.Timer m_timer;
        /// <summary>
        /// The left panel holds the graph tabs and the right panel the side tabs; the splitter
        /// position is set only once, during InitializeComponent.
        /// </summary>
        private System.Windows.Forms.SplitContainer splitContainer;
        /// <summary>
        /// Holds one graph per page, and every lookup helper assumes the graph is the page's first
        /// child control.
        /// </summary>
        private System.Windows.Forms.TabControl tabControlLeftSide;
        private System.Windows.Forms.TabControl tabControlRightSide;
        private System.ComponentModel.IContainer components;

        #endregion  // Controls

        #region Members

        /// <summary><c>m_currMaster</c> current master id </summary>
        protected System.ValueType m_currMaster;

        protected System.ValueType m_refModeSyncState;

        /// <summary><c>m_appList</c> app list</summary>
        protected ArrayList m_appList;

        /// <summary><c>m_dmRef</c> reference map </summary>
        protected KNDesignMap m_dmRef;               

        // current ObteNix control
        protected ObteNix.ObteNix m_currentObteNix;  

        /// <summary><c>m_legacyType</c> legacy map type </summary>
        protected KNLegacyObjectType m_legacyType;       

        /// <summary> m_knSystem reference a KN System </summary>
        protected KNSystem m_knSystem;                   

        // logical document
        protected KNDocument m_logicalDoc;           

        protected int m_multipleCloseMode;               // 0 - don't know what to do, ask

        protected bool m_ignoreCheckInHooks;             // used to set offline and pick map

        // for pw is there a connection failed
        protected bool m_ConnectionFailed;

        /// <summary>
        /// True only between a graph's before and after show-docs-in-search-results events;
        /// CanDisplayInSearchResults reports this value.
        /// </summary>
        protected bool m_ownInitiatedSearchResults;

        /// <summary> m_pwSelDocGuid is the pw id of the current selection </summary>
        protected System.ValueType m_pwSelDocGuid;

        /// <summary> m_pwSelProjGuid is the pw project id of the current selection </summary>
        protected System.ValueType m_pwSelProjGuid;

        protected string m_pwDataSourceName;

        protected bool m_dsNamesAddedToKdms;

        /// <summary>
        /// Index of a closed tab. OnTabItemRemoved reads it to choose the neighbouring tab and then
        /// resets it to -1.
        /// </summary>
        protected int m_closedTabItemIdx;

        /// <summary><c>m_linkersButtons</c> contains references to all application linkders buttons</summary> 
        protected ArrayList m_linkersButtons;

        /// <summary>m_consitencyCheckForm contains WPF consistency check form</summary>
        protected System.Windows.Forms.Form m_consitencyCheckForm;

        /// <summary>
        /// Ids that ValidateDeleteMaps returns in PrepareDeleteMapFiles; HandleDeleteMapFiles hands
        /// them to RemoveDesignMaps and nulls the field afterwards.
        /// </summary>
        protected Int32[] m_numIdsForDelete;

        /// <summary>
        /// Number of maps passed to the last PrepareDeleteMapFiles call that reached validation.
        /// HandleDeleteMapFiles compares it with the undeleted count and resets it to 0.
        /// </summary>
        protected int m_nMapsPreparedForDelete;

        /// <summary>
        /// Size placeholder
        /// </summary>
        protected System.Windows.Forms.Form m_sizePlaceholder;

        #endregion  // Members

        #region Component Designer generated code

        /// <summary>
        /// Creates every child control first, then sets properties and event wiring while layout is
        /// suspended, and resumes the pane's layout at the end. Texts come from DMPWClient's
        /// localized resources and images from the ComponentResourceManager for DesignerPane. The
        /// splitter distance is 80% of the split container's width at this moment; for example, a
        /// width of 500 gives 400. ObteNix1 gets a fresh KNDesignMap and KNSettings here, but
        /// OnFormLoad replaces its design map.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DesignerPane));
            DranoTo.KNDesignMap knDesignMap1 = new DranoTo.KNDesignMap();
            ObteNix.KNSettings knSettings1 = new ObteNix.KNSettings();
            this.ToolStrip1 = new System.Windows.Forms.ToolStrip();
            this.btnPrint = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.ToolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.btnLeft = new System.Windows.Forms.ToolStripButton();
            this.btnRight = new System.Windows.Forms.ToolStripButton();
            this.btnUp = new System.Windows.Forms.ToolStripButton();
            this.btnDown = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
            this.btnZoomAll = new System.Windows.Forms.ToolStripButton();
            this.btnZoomWindow = new System.Windows.Forms.ToolStripButton();
            this.btnZoomActualSize = new System.Windows.Forms.ToolStripButton();
            this.btnZoomIn = new System.Windows.Forms.ToolStripButton();
            this.btnZoomOut = new System.Windows.Forms.ToolStripButton();
            this.btnBirdView = new System.Windows.Forms.ToolStripButton();
            this.btnRefresh = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.btnSetup = new System.Windows.Forms.ToolStripDropDownButton();
            this.mnuWindowPos = new System.Windows.Forms.ToolStripMenuItem();
            this.designSeparator = new System.Windows.Forms.ToolStripSeparator();
            this.blockFilter2 = new DmWpfControls.BlockFilterTabControl();
            this.Search1 = new DranoTo.Search();
            this.KnNodePropertyPage1 = new DmWpfControls.PropertyTabControl();
            this.ObteNix1 = new ObteNix.ObteNix();
            this.mnuFloating = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuDocked = new System.Windows.Forms.ToolStripMenuItem();
            this.btnSync = new System.Windows.Forms.ToolStripButton();
            this.m_timer = new System.Windows.Forms.Timer(this.components);
            this.tabPropertiesHost = new System.Windows.Forms.Integration.ElementHost();
            this.tabBlockFilterHost = new System.Windows.Forms.Integration.ElementHost();
            this.tabControlRightSide = new System.Windows.Forms.TabControl();
            this.tabControlLeftSide = new System.Windows.Forms.TabControl();
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.tabControlLeftSide.SuspendLayout();
            this.tabControlRightSide.SuspendLayout();
            this.splitContainer.SuspendLayout();
            this.ToolStrip1.SuspendLayout();
            this.SuspendLayout();

            this.ToolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                this.btnPrint,
                this.ToolStripSeparator1,
                this.btnLeft,
                this.btnRight,
                this.btnUp,
                this.btnDown,
                this.ToolStripSeparator2,
                this.btnZoomAll,
                this.btnZoomWindow,
                this.btnZoomActualSize,
                this.btnZoomIn,
                this.btnZoomOut,
                this.btnBirdView,
                this.ToolStripSeparator3,
                this.btnSync,
                this.btnRefresh,
                this.ToolStripSeparator4,
                this.btnSetup});
            this.ToolStrip1.Location = new System.Drawing.Point(0, 0);
            this.ToolStrip1.Name = "ToolStrip1";
            this.ToolStrip1.Size = new System.Drawing.Size(828, 25);
            this.ToolStrip1.TabIndex = 2;
            this.ToolStrip1.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtToolStrip1");
            this.ToolStrip1.Dock = System.Windows.Forms.DockStyle.Top;

            this.btnPrint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnPrint.Image = ((System.Drawing.Image)(resources.GetObject("btnPrint.Image")));
            this.btnPrint.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnPrint.Name = "btnPrint";
            this.btnPrint.Size = new System.Drawing.Size(23, 22);
            this.btnPrint.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtPrint");
            this.btnPrint.ToolTipText = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtPrint Dependency Map");
            this.btnPrint.Click += new System.EventHandler(this.OnBtnPrint);

            this.ToolStripSeparator1.Name = "ToolStripSeparator1";
            this.ToolStripSeparator1.Size = new System.Drawing.Size(6, 25);

            this.ToolStripSeparator2.Name = "ToolStripSeparator2";
            this.ToolStripSeparator2.Size = new System.Drawing.Size(6, 25);

            this.btnSetup.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnSetup.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
                this.mnuWindowPos});
            this.btnSetup.Image = ((System.Drawing.Image)(resources.GetObject("btnSetup.Image")));
            this.btnSetup.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnSetup.Name = "btnSetup";
            this.btnSetup.Size = new System.Drawing.Size(29, 22);
            this.btnSetup.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtReferences");
            this.btnSetup.ToolTipText = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtSettings");

            this.btnRefresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnRefresh.Image = ((System.Drawing.Image)(resources.GetObject("btnRefresh.Image")));
            this.btnRefresh.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnRefresh.Name = "btnRefresh";
            this.btnRefresh.Size = new System.Drawing.Size(23, 22);
            this.btnRefresh.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtRefresh");
            this.btnRefresh.Click += new System.EventHandler(this.OnBtnRefreshClick);

            this.btnLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnLeft.Image = ((System.Drawing.Image)(resources.GetObject("btnLeft.Image")));
            this.btnLeft.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnLeft.Name = "btnLeft";
            this.btnLeft.Size = new System.Drawing.Size(23, 22);
            this.btnLeft.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtLeft");
            this.btnLeft.Click += new System.EventHandler(this.OnArrowLeftBtn);

            this.btnRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnRight.Image = ((System.Drawing.Image)(resources.GetObject("btnRight.Image")));
            this.btnRight.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnRight.Name = "btnRight";
            this.btnRight.Size = new System.Drawing.Size(23, 22);
            this.btnRight.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtRight");
            this.btnRight.Click += new System.EventHandler(this.OnArrowRightBtn);

            this.btnUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnUp.Image = ((System.Drawing.Image)(resources.GetObject("btnUp.Image")));
            this.btnUp.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnUp.Name = "btnUp";
            this.btnUp.Size = new System.Drawing.Size(23, 22);
            this.btnUp.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtUp");
            this.btnUp.Click += new System.EventHandler(this.OnArrowUpBtn);

            this.btnDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnDown.Image = ((System.Drawing.Image)(resources.GetObject("btnDown.Image")));
            this.btnDown.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnDown.Name = "btnDown";
            this.btnDown.Size = new System.Drawing.Size(23, 22);
            this.btnDown.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtDown");
            this.btnDown.Click += new System.EventHandler(this.OnArrowDownBtn);

            this.ToolStripSeparator4.Name = "ToolStripSeparator4";
            this.ToolStripSeparator4.Size = new System.Drawing.Size(6, 25);

            this.btnZoomAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnZoomAll.Image = ((System.Drawing.Image)(resources.GetObject("btnZoomAll.Image")));
            this.btnZoomAll.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnZoomAll.Name = "btnZoomAll";
            this.btnZoomAll.Size = new System.Drawing.Size(23, 22);
            this.btnZoomAll.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtZoom All");
            this.btnZoomAll.Click += new System.EventHandler(this.OnZoomAllBtn);

            this.btnZoomWindow.CheckOnClick = true;
            this.btnZoomWindow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnZoomWindow.Image = ((System.Drawing.Image)(resources.GetObject("btnZoomWindow.Image")));
            this.btnZoomWindow.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnZoomWindow.Name = "btnZoomWindow";
            this.btnZoomWindow.Size = new System.Drawing.Size(23, 22);
            this.btnZoomWindow.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtZoom Window");
            this.btnZoomWindow.Click += new System.EventHandler(this.OnZoomWindowBtn);

            this.btnZoomActualSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnZoomActualSize.Image = ((System.Drawing.Image)(resources.GetObject("btnZoomActualSize.Image")));
            this.btnZoomActualSize.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnZoomActualSize.Name = "btnZoomActualSize";
            this.btnZoomActualSize.Size = new System.Drawing.Size(23, 22);
            this.btnZoomActualSize.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtActual Size");
            this.btnZoomActualSize.Click += new System.EventHandler(this.OnZoomActualSizeBtn);

            this.btnZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnZoomIn.Image = ((System.Drawing.Image)(resources.GetObject("btnZoomIn.Image")));
            this.btnZoomIn.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnZoomIn.Name = "btnZoomIn";
            this.btnZoomIn.Size = new System.Drawing.Size(23, 22);
            this.btnZoomIn.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtZoom In");
            this.btnZoomIn.Click += new System.EventHandler(this.OnZoomInBtn);

            this.btnZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnZoomOut.Image = ((System.Drawing.Image)(resources.GetObject("btnZoomOut.Image")));
            this.btnZoomOut.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnZoomOut.Name = "btnZoomOut";
            this.btnZoomOut.Size = new System.Drawing.Size(23, 22);
            this.btnZoomOut.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtZoom Out");
            this.btnZoomOut.Click += new System.EventHandler(this.OnZoomOutBtn);

            this.btnBirdView.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnBirdView.Image = ((System.Drawing.Image)(resources.GetObject("btnBirdView.Image")));
            this.btnBirdView.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnBirdView.Name = "btnBirdView";
            this.btnBirdView.Size = new System.Drawing.Size(23, 22);
            this.btnBirdView.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtBird View");
            this.btnBirdView.Click += new System.EventHandler(this.OnBirdViewBtn);

            this.ToolStripSeparator3.Name = "ToolStripSeparator3";
            this.ToolStripSeparator3.Size = new System.Drawing.Size(6, 25);

            this.mnuWindowPos.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
                this.mnuFloating,
                this.mnuDocked});
            this.mnuWindowPos.Name = "mnuWindowPos";
            this.mnuWindowPos.Size = new System.Drawing.Size(222, 22);
            this.mnuWindowPos.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtWindow Position");
            this.mnuWindowPos.DropDownOpening += new System.EventHandler(this.OnPreDisplayWinPosMnuItems);

            this.designSeparator.Name = "designSeparator";
            this.designSeparator.Size = new System.Drawing.Size(6, 25);

            this.tabBlockFilterHost.Name = "blockFilter2";
            this.tabBlockFilterHost.Child = this.blockFilter2;
            this.tabBlockFilterHost.Size = new System.Drawing.Size(263, 512);
            this.tabBlockFilterHost.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabBlockFilterHost.TabIndex = 0;
            this.tabBlockFilterHost.Visible = true;
            this.blockFilter2.HideBlocks += new DmWpfControls.BlockFilterTabControl.HideBlocksEventHandler(this.OnBlockFilterHideBlocks);
            this.blockFilter2.ShowBlocks += new DmWpfControls.BlockFilterTabControl.ShowBlocksEventHandler(this.OnBlockFilterShowBlocks);
            this.blockFilter2.DepthChanged += new DmWpfControls.BlockFilterTabControl.DepthChangedEventHandler(this.OnBlockFilterDepthChanged);
            this.blockFilter2.RelationFilterChanged += new DmWpfControls.BlockFilterTabControl.RelationFilterChangedEventHandler(this.OnBlockFilterRelationsChanged);
            this.blockFilter2.SelectBlocks += new DmWpfControls.BlockFilterTabControl.SelectBlocksEventHandler(this.OnBlockFilterSelectBlocks);

            this.Search1.DesignMapOnly = true;
            this.Search1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Search1.Location = new System.Drawing.Point(0, 0);
            this.Search1.Name = "Search1";
            this.Search1.Project = null;
            this.Search1.Size = new System.Drawing.Size(263, 512);
            this.Search1.TabIndex = 20;
            this.Search1.ShowResult += new DranoTo.Search.ShowResultEventHandler(this.OnSearchShowResults);

            this.KnNodePropertyPage1.Name = "KnNodePropertyPage1";
            this.tabPropertiesHost.Child = this.KnNodePropertyPage1;
            this.tabPropertiesHost.Size = new System.Drawing.Size(263, 512);
            this.tabPropertiesHost.Dock = System.Windows.Forms.DockStyle.Fill;

            this.ObteNix1.AllowGroup = true;
            this.ObteNix1.AllowLabelEdit = false;
            this.ObteNix1.AllowTest = true;
            this.ObteNix1.AutoHighlightSelection = true;
            this.ObteNix1.Closure = null;
            this.ObteNix1.CompactMode = false;
            this.ObteNix1.DesignMap = knDesignMap1;
            this.ObteNix1.DesignMapChanged = false;
            this.ObteNix1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ObteNix1.Filter = null;
            this.ObteNix1.GraphMode = EnumGraphMode.ReadOnlyMode;
            this.ObteNix1.GroupLayOut = false;
            this.ObteNix1.IsFreeStyle = false;
            this.ObteNix1.IsReadOnly = false;
            this.ObteNix1.Location = new System.Drawing.Point(1, 1);
            this.ObteNix1.ManualEdit = false;
            this.ObteNix1.MaximumZoomRatio = 5F;
            this.ObteNix1.Name = "ObteNix1";
            this.ObteNix1.Orientation = KNDesignMapView.enumOrientation.Left;
            this.ObteNix1.OwnerDraw = false;
            this.ObteNix1.SelectMode = EnumSelectMode.SelectNormal;
            this.ObteNix1.Settings = knSettings1;
            this.ObteNix1.ShowBirdView = false;
            this.ObteNix1.ShowLinkText = true;
            this.ObteNix1.ShowScrollBar = true;
            this.ObteNix1.ShowToolTip = true;
            this.ObteNix1.Size = new System.Drawing.Size(317, 539);
            this.ObteNix1.TabIndex = 2;
            this.ObteNix1.View = "";
            this.ObteNix1.ZoomRatio = 1.25F;
            this.ObteNix1.HiddenBlocksChange += new ObteNix.ObteNix.HiddenBlocksChangeEventHandler(this.OnHiddenBlocksChange);
            this.ObteNix1.AfterZoomView += new ObteNix.ObteNix.AfterZoomViewEventHandler(this.OnGraphAfterZoomView);
            this.ObteNix1.ShowPropertyPage += new ObteNix.ObteNix.ShowPropertyPageEventHandler(this.OnGraphShowPropertyPage);
            this.ObteNix1.SelectionChange += new ObteNix.ObteNix.SelectionChangeEventHandler(this.OnGraphSelChange);
            this.ObteNix1.BirdViewToggled += new ObteNix.ObteNix.BirdViewToggledEventHandler(this.OnBirdViewToggled);
            this.ObteNix1.OnBeforeShowDocsInSearchResults += new ObteNix.ObteNix.OnBeforeShowDocsInSearchResultsEventHandler(this.OnGraphBeforeShowDocsInSearchResults);
            this.ObteNix1.OnAfterShowDocsInSearchResults += new ObteNix.ObteNix.OnAfterShowDocsInSearchResultsEventHandler(this.OnGraphAfterShowDocsInSearchResults);
            this.ObteNix1.Dock = System.Windows.Forms.DockStyle.Fill;

            this.btnSync.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnSync.Image = ((System.Drawing.Image)(resources.GetObject("btnSync.Image")));
            this.btnSync.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnSync.Name = "btnSync";
            this.btnSync.Size = new System.Drawing.Size(23, 22);
            this.btnSync.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtSync with document list");
            this.btnSync.Click += new System.EventHandler(this.OnBtnSyncClick);

            this.m_timer.Interval = 1000;
            this.m_timer.Tick += new System.EventHandler(this.OnTimerTick);

            this.mnuFloating.Name = "mnuFloating";
            this.mnuFloating.Size = new System.Drawing.Size(152, 22);
            this.mnuFloating.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtFloating");
            this.mnuFloating.Click += new System.EventHandler(this.OnUndock);

            this.mnuDocked.Name = "mnuDocked";
            this.mnuDocked.Size = new System.Drawing.Size(152, 22);
            this.mnuDocked.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtDocked");
            this.mnuDocked.Click += new System.EventHandler(this.OnDock);

            this.tabControlRightSide.Visible = true;
            this.tabControlRightSide.Dock = System.Windows.Forms.DockStyle.Fill;

            this.tabControlLeftSide.Visible = true;
            this.tabControlLeftSide.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabControlLeftSide.MouseUp += new System.Windows.Forms.MouseEventHandler(this.OnMainTabMouseUp);

            this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer.SplitterWidth = 2;
            this.splitContainer.SplitterDistance = (int)(this.splitContainer.Width * 0.8);
            this.splitContainer.Panel1.Controls.Add(this.tabControlLeftSide);
            this.splitContainer.Panel2.Controls.Add(this.tabControlRightSide);

            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainer);
            this.Controls.Add(this.ToolStrip1);
            this.Name = "DesignerPane";
            this.Size = new System.Drawing.Size(828, 588);
            this.Load += new System.EventHandler(this.OnFormLoad);
            this.Resize += new System.EventHandler(this.OnResize);
            this.ToolStrip1.ResumeLayout(false);
            this.ToolStrip1.PerformLayout();
            this.tabControlRightSide.ResumeLayout(false);
            this.splitContainer.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion  // Component Designer generated code

        #region Methods

        #region public interface methods
        #endregion  // public interface methods

        #region protected methods

        #region event handlings
        protected void KnNodePropertyPage1_Load(object sender, System.EventArgs e) {
        }

        /// <summary>
        /// Keeps m_sizePlaceholder, when one is set, at exactly the pane's size on every resize;
        /// with no placeholder nothing happens.
        /// </summary>
        protected void OnResize(object sender, System.EventArgs e) {
            if (null != m_sizePlaceholder) {
                System.Drawing.Size sz = this.Size;
                m_sizePlaceholder.Size = sz;
            }
        }

        /// <summary>
        /// Each arrow button sets the current graph's orientation and then calls UpdateArrowBtns,
        /// so the clicked button becomes the only checked one. This requires m_currentObteNix to be
        /// set, which OnFormLoad does.
        /// </summary>
        protected void OnArrowLeftBtn(object sender, EventArgs e) {
            m_currentObteNix.Orientation = KNDesignMapView.enumOrientation.Left;
            UpdateArrowBtns();
        }

        protected void OnArrowRightBtn(object sender, EventArgs e) {
            m_currentObteNix.Orientation = KNDesignMapView.enumOrientation.Right;
            UpdateArrowBtns();
        }

        protected void OnArrowUpBtn(object sender, EventArgs e) {
            m_currentObteNix.Orientation = KNDesignMapView.enumOrientation.Up;
            UpdateArrowBtns();
        }

        protected void OnArrowDownBtn(object sender, EventArgs e) {
            m_currentObteNix.Orientation = KNDesignMapView.enumOrientation.Down;
            UpdateArrowBtns();
        }

        /// <summary>Handle when the user control is loaded. We set up 3 things here: 1. allocate 
        /// member variables; 2. customize the ObteNix; and 3. setup the connection
        /// to PW.
        /// </summary>
        /// 
        protected void OnFormLoad(object sender, System.EventArgs e) {

            // A fresh system, reference map and application list are created on every load, so any
            // state built before the load is replaced.
            m_knSystem = new KNSystem();
            m_dmRef = new KNDesignMap();
            m_appList = new ArrayList();
            m_currMaster = null;
            m_refModeSyncState = null;

            // Marks the reference map as the viewer map that ObteNix1 shows.
            m_dmRef.IsDMViewer = true;

            // ObteNix1 stays the current graph until SetupCurrentObteNix or AddNewKDMTab re-points
            // m_currentObteNix. All toolbar handlers act through this field.
            m_currentObteNix = this.ObteNix1;
            m_currentObteNix.SetupKNSystem(m_knSystem);
            m_currentObteNix.DesignMap = m_dmRef;
            m_currentObteNix.GraphMode = EnumGraphMode.ReadOnlyMode;

            // Registers the linker for PW documents with the system before SetupSystem runs.
            m_knSystem.GetApplicationLinkers().Add(new PWDocLinker());
            m_legacyType = KNSystem.DefaultLegacyObjectType;

            // The logical document is a local placeholder with a fixed id. AddCivilModelNode
            // attaches it as the offline document of model nodes. The tab menu, Save All and the
            // open-folder check skip any map whose document id equals this value.
            m_logicalDoc = new KNDocument();
            m_logicalDoc.ID = "LOGICAL_DOCUMENT";
            m_logicalDoc.Name = "LOGICAL_DOCUMENT";
            m_logicalDoc.DisplayName = "LOGICAL_DOCUMENT";
            m_logicalDoc.SetLocalVersion("0");
            m_logicalDoc.SetServerVersion("0");
            m_logicalDoc.KnowledgeStoreID = KNProjects.RootID;

            // The result of SetupSystem is ignored here. On failure the timer stays off, but the
            // rest of the load still runs.
            SetupSystem();
            Search1.DesignMap = m_currentObteNix.DesignMap;

            // The orientation is set to up before Show. UpdateBtnSyncState then sets the sync
            // button image and the viewer's background color.
            m_currentObteNix.Orientation = KNDesignMapView.enumOrientation.Up;
            m_currentObteNix.Show(false, false);
            UpdateControlsByState();
            UpdateBtnSyncState();
        }
        /// <summary>As handler of the event raised from ToolBox
        /// </summary>
        /// <param name="barObject">Either a KNNodeType or a KNNode
        /// </param>
        protected void OnToolBoxPlaceBlock(Object barObject) {
            // Type checks are exact, so an object of a class derived from KNNodeType or KNNode is
            // ignored. Both branches pass the same (-1, -1) point and false;
            // OnToolBoxPlaceBlockInComponent differs only by passing true.
            if (null != m_currentObteNix) {
                if (barObject.GetType() == typeof(KNNodeType)) {
                    PointF pt = new PointF(-1f, -1f);
                    m_currentObteNix.PlaceBlock((KNNodeType)barObject, false, pt);
                } else if (barObject.GetType() == typeof(KNNode)) {
                    PointF pt = new PointF(-1f, -1f);
                    m_currentObteNix.PlaceBlock((KNNode)barObject, false, pt);
                }
            }
        }

        /// <summary>As handler of the event raised from ToolBox
        /// </summary>
        /// <param name="barObject">Either a KNNodeType or a KNNode
        /// </param>
        protected void OnToolBoxPlaceBlockAndLink(Object barObject) {
            ObteNix.ObteNix graph = m_currentObteNix;
            // Linking needs an anchor. Nothing is placed unless the current selection's object is
            // exactly a KNGNode, so a group, a component or an empty selection makes the call a
            // no-op.
            if (null != graph && null != graph.Selection &&
                null != graph.Selection.CurrentObject &&
                typeof(KNGNode) == m_currentObteNix.Selection.CurrentObject.GetType()) {
                if (barObject.GetType() == typeof(KNNodeType)) {
                    m_currentObteNix.PlaceBlockAndLink((KNNodeType)barObject, false);
                } else if (barObject.GetType() == typeof(KNNode)) {
                    m_currentObteNix.PlaceBlockAndLink((KNNode)barObject, false);
                }
            }
        }

        /// <summary>As handler of the event raised from ToolBox
        /// </summary>
        /// <param name="barObject">Either a KNNodeType or a KNNode
        /// </param>
        protected void OnToolBoxPlaceBlockInComponent(Object barObject) {
            // Same as OnToolBoxPlaceBlock except for the true flag passed to PlaceBlock.
            if (null != m_currentObteNix) {
                if (barObject.GetType() == typeof(KNNodeType)) {
                    PointF pt = new PointF(-1f, -1f);
                    m_currentObteNix.PlaceBlock((KNNodeType)barObject, true, pt);
                } else if (barObject.GetType() == typeof(KNNode)) {
                    PointF pt = new PointF(-1f, -1f);
                    m_currentObteNix.PlaceBlock((KNNode)barObject, true, pt);
                }
            }
        }

        protected void OnToolBoxStatusSelected(KNStatus status) {
            // Applies the status chosen in the toolbox to the current graph; with no current graph
            // the status is dropped.
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null != graph) {
                graph.SetStatus(status);
            }
        }

        protected void OnSelTabChanged(Object sender, EventArgs e) {
            // The current graph must be re-pointed first, because UpdateControlsByState and the
            // focus call both work on m_currentObteNix.
            SetupCurrentObteNix();
            UpdateControlsByState();
            m_currentObteNix.Focus();
        }

        protected void OnSelTabChanging(Object sender, EventArgs e) {
        }

        protected void OnTabItemOpen(Object sender, EventArgs e) {
            // Opening a tab clears the visible property page so that it does not keep showing a
            // node from the previous map.
            if (KnNodePropertyPage1.Visible) {
                KnNodePropertyPage1.ActiveNode = null;
            }
        }

        protected void OnTabItemRemoved(Object sender, System.EventArgs e) {


            // Prefers the tab just before the closed one and consumes the stored index at once.
            // Example: closing index 3 tries index 2; if page 2 is hidden it steps to 1. The loop
            // stops at the first visible page, or when the index reaches 0, which is then used
            // without a visibility check.
            int idxToSelect = m_closedTabItemIdx - 1;
            m_closedTabItemIdx = -1;

            // select another tab item
            if (0 != tabControlLeftSide.TabPages.Count) {
                if (0 < idxToSelect) {
                    while (!tabControlLeftSide.TabPages[idxToSelect].Visible) {
                        idxToSelect--;
                        if (0 >= idxToSelect) {
                            break;
                        }
                    }
                }
                // Closing the first tab gives -1, and an index past the end also falls back;
                // either case selects page 0.
                if (0 > idxToSelect || tabControlLeftSide.TabPages.Count <= idxToSelect) {
                    idxToSelect = 0;
                }
                tabControlLeftSide.SelectedTab = tabControlLeftSide.TabPages[idxToSelect];
            }
        }

        protected void OnTabIndexChanged(Object sender, EventArgs e) {

        }

        protected void OnZoomAllBtn(Object sender, EventArgs e) {
            // Zoom All and Actual Size call the same Zoom overload and differ only in the ratio: 0
            // here and 1 in OnZoomActualSizeBtn.
            m_currentObteNix.Zoom(0f, false, false);
        }

        protected void OnZoomWindowBtn(Object sender, EventArgs e) {
            // Toggles between the zoom-window and normal select modes. OnGraphAfterZoomView
            // switches back to normal after each zoom, so one zoom-window drag ends the mode. The
            // button has CheckOnClick, so its check mark flips on every click.
            if (EnumSelectMode.SelectZoomWindow == m_currentObteNix.SelectMode) {
                m_currentObteNix.SelectMode = EnumSelectMode.SelectNormal;
            } else {
                m_currentObteNix.SelectMode = EnumSelectMode.SelectZoomWindow;
            }
        }

        protected void OnZoomActualSizeBtn(Object sender, EventArgs e) {
            m_currentObteNix.Zoom(1f, false, false);
        }

        protected void OnZoomInBtn(Object sender, EventArgs e) {
            m_currentObteNix.Zoom(true);
        }

        protected void OnZoomOutBtn(Object sender, EventArgs e) {
            m_currentObteNix.Zoom(false);
        }

        protected void OnBirdViewBtn(Object sender, EventArgs e) {
            m_currentObteNix.ToggleBirdView();
        }

        protected void OnGraphAfterZoomView(Object sender, float oldZoomRatio, float newZoomRatio) {
            // Any completed zoom resets the current graph to normal selection, whichever graph
            // raised the event.
            m_currentObteNix.SelectMode = EnumSelectMode.SelectNormal;
        }

        protected void OnGraphShowPropertyPage(DranoTo.KNDesignMapNode in_designNode, bool in_isReadOnly, bool in_forcePopUp) {
            // tabvisible is always true, so the node is shown only when the property page is
            // visible and is cleared otherwise.
            Boolean tabvisible = true;
            if (tabvisible == KnNodePropertyPage1.Visible) {
                try {
                    // The page receives the result of KNNode.Clone() rather than the graph's own
                    // node. Any exception is swallowed, and the page keeps what it showed before.
                    KnNodePropertyPage1.ActiveNode = in_designNode.KNNode.Clone();
                } catch (Exception) {
                }
            } else {
                KnNodePropertyPage1.ActiveNode = null;
            }
        }
        protected void OnGraphSelChange(ObteNix.KNGSelection in_currrentSelection) {
            // Only node, group, component and common-practices objects feed the property page;
            // anything else, including a null selection, clears it.
            if (null != in_currrentSelection && null != in_currrentSelection.CurrentObject &&
            (typeof(ObteNix.KNGNode) == in_currrentSelection.CurrentObject.GetType() ||
            typeof(ObteNix.KNGGroup) == in_currrentSelection.CurrentObject.GetType() ||
            typeof(ObteNix.KNGComponent) == in_currrentSelection.CurrentObject.GetType() ||
            typeof(ObteNix.KNGCommonPractices) == in_currrentSelection.CurrentObject.GetType())) {
                if (!KnNodePropertyPage1.Visible) {
                    KnNodePropertyPage1.ActiveNode = null;
                } else {
                    try {
                        // The object is cast to KNGNode for every accepted type. An exception from
                        // the cast or from UpdateData is swallowed, and the page keeps its
                        // previous content.
                        ObteNix.KNGNode KnGNode = (ObteNix.KNGNode)(in_currrentSelection.CurrentObject);
                        KnNodePropertyPage1.UpdateData(KnGNode.DesignMapNode);
                    } catch (Exception) {
                    }
                }
            } else {
                KnNodePropertyPage1.ActiveNode = null;
            }
            // Control state is refreshed after every selection change, whichever branch ran.
            UpdateControlsByState(false);
        }

        protected void OnGraphBeforeShowDocsInSearchResults(Object sender) {
            // Before a graph pushes documents into the search results, the sync button is forced
            // into its locked state. The flag is raised so that CanDisplayInSearchResults returns
            // true until OnGraphAfterShowDocsInSearchResults lowers it.
            btnSync.Checked = true;
            m_ownInitiatedSearchResults = true;
            UpdateBtnSyncState();
        }

        protected void OnGraphAfterShowDocsInSearchResults(Object sender) {
            m_ownInitiatedSearchResults = false;
        }

        protected void OnPropertyTabVisibleChanged(Object sender, System.EventArgs e) {
            // Re-runs the selection logic so the page fills when it becomes visible and clears
            // when it is hidden.
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null != graph) {
                OnGraphSelChange(graph.Selection);
            }
        }

        protected void OnPropertyTabImpactAnalysisChanged(Object sender, KNNode node) {
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null != graph) {
                graph.Refresh(false);
            }
        }

        protected void OnSearchShowResults(Object in_mapOrNode, KNProject in_refProject, ref bool out_dmOpened) {
            // Null and container tree nodes are ignored. Type checks are exact, so out_dmOpened is
            // set only for a KNDesignMap and is otherwise left as the caller passed it.
            if (null != in_mapOrNode && typeof(KNContainerTreeNode) != in_mapOrNode.GetType()) {
                if (typeof(KNDesignMap) == in_mapOrNode.GetType()) {
                    KNDesignMap dm = (KNDesignMap)in_mapOrNode;
                    // Reports whether any left tab already shows a map with this ID; the map
                    // itself is not opened here.
                    out_dmOpened = (null != FindDesignMapContainigTab(dm.ID)) ? true : false;
                } else if (typeof(KNDesignMapNode) == in_mapOrNode.GetType()) { // Need to check if hidden first then show
                    ObteNix.ObteNix graph = m_currentObteNix;
                    if (null != graph && null != graph.Selection) {
                        KNDesignMapNode node = (KNDesignMapNode)in_mapOrNode;
                        // A hidden node is first unhidden, and the block filter gets the updated
                        // hidden list, before the node is selected. The selected block is
                        // therefore one the graph shows.
                        if (m_currentObteNix.get_EnforceHiddenBlocks(true).Contains(node.ID)) {
                            m_currentObteNix.UnhideBlock(node.ID);
                            blockFilter2.SetHiddenNodes(m_currentObteNix.get_EnforceHiddenBlocks(true), true);
                        }
                        m_currentObteNix.Selection.SetSelection(node.ID);
                    }
                }
            }
        }

        protected void OnBlockFilterHideBlocks(object sender, DmWpfControls.HideBlocksEventArgs e) {
            // Passes the filter's clear flag and ids straight to the current graph;
            // OnHiddenBlocksChange handles the opposite direction.
            if (null != blockFilter2) {
                ObteNix.ObteNix graph = m_currentObteNix;
                if (null != graph) {
                    graph.set_EnforceHiddenBlocks(e.needClearHidden, e.blockIds);
                }
            }
        }
        protected void OnBlockFilterShowBlocks(object sender, DmWpfControls.ShowBlocksEventArgs e) {
            if (null != blockFilter2 && null != m_currentObteNix) {
                // The ids to show go into a SortedList for keyed lookup. Duplicate ids just
                // overwrite the same key, and the keys must be comparable with one another.
                SortedList listForFastSearch = new SortedList();
                ArrayList eraseHiddenNodes = new ArrayList();
                ArrayList hiddenNodes = m_currentObteNix.get_EnforceHiddenBlocks(false);

                int iNode = 0;
                if (0 < e.blockIds.Count) {
                    do {
                        listForFastSearch[e.blockIds[iNode]] = null;
                        iNode++;
                    } while (iNode < e.blockIds.Count);
                }

                iNode = 0;
                // Collects every currently hidden id that is not being shown, so eraseHiddenNodes
                // ends up holding the blocks that stay hidden.
                if (0 < hiddenNodes.Count) {
                    do {
                        if (!listForFastSearch.ContainsKey(hiddenNodes[iNode])) {
                            eraseHiddenNodes.Add(hiddenNodes[iNode]);
                        }
                        ++iNode;
                    } while (iNode < hiddenNodes.Count);
                }

                // The hidden set is cleared and replaced by that remainder. Example: hidden {A, B,
                // C} and show {B} give {A, C}, so B becomes visible.
                m_currentObteNix.set_EnforceHiddenBlocks(true, eraseHiddenNodes);
            }
        }
        protected void OnBlockFilterSelectBlocks(object sender, DmWpfControls.SelectBlocksEventArgs e) {
            if (null != blockFilter2) {
                ObteNix.ObteNix graph = m_currentObteNix;
                if (null != graph) {
                    ObteNix.KNGSelection selection = graph.Selection;
                    if (null != selection) {
                        // The selection is cleared first only when the filter asks for it;
                        // otherwise the existing selection stays in place before SetSelection
                        // runs.
                        if (e.needClearSelection) {
                            selection.SelectNone();
                        }
                        selection.SetSelection(e.blockIds, false, e.selectOnlyCircular);
                    }
                }
            }
        }

        protected void OnBlockFilterDepthChanged(object sender, System.EventArgs e) {
            // Depth changes matter only for the viewer. Dependencies are rebuilt only when the
            // selected tab's graph is ObteNix1; for opened maps the change is ignored.
            if (GetGraphControlFromPage(tabControlLeftSide.SelectedTab) == ObteNix1) {
                AddDocumentDependencies(false);
                UpdateControlsByState();
            }
        }

        protected void OnBlockFilterRelationsChanged(object sender, System.EventArgs e) {
            // Follows the same rule as depth changes: only the viewer tab is rebuilt.
            if (GetGraphControlFromPage(tabControlLeftSide.SelectedTab) == ObteNix1) {
                AddDocumentDependencies(false);
                UpdateControlsByState();
            }
        }

        protected void OnKDMFilterChanged() {
            if (null != blockFilter2 && null != m_currentObteNix) {
                KNDesignMapFilter filter;
                // A new filter, and a closure named Default, are built on every change from the
                // block filter's depth and map list. Direction 2 is set on the closure, and both
                // are installed before a Refresh(true) redraw.
                KNCustomziedFilter closure = new KNCustomziedFilter("Default");

                filter = new KNDesignMapFilter();
                if (null != closure && null != filter) {
                    filter.Depth = blockFilter2.KDMDepth;
                    filter.Maps = blockFilter2.KDMFilter;
                    closure.SetDirection(2);
                    m_currentObteNix.Filter = filter;
                    m_currentObteNix.Closure = closure;
                    m_currentObteNix.Refresh(true);
                }
            }
        }
        protected void OnHiddenBlocksChange(ArrayList blocks) {
            // Graph-to-filter direction: ObteNix1 reports its hidden blocks, and the filter's list
            // is replaced with them.
            DmWpfControls.BlockFilterTabControl blockFilter = this.blockFilter2;
            if (null != blockFilter) {
                blockFilter.SetHiddenNodes(blocks, true);
            }
        }
        protected void OnBirdViewToggled(bool birdViewShown) {
            // Refreshes the toolbar state after the bird view is shown or hidden.
            UpdateControlsByState(false);
        }

        protected void OnDock(Object sender, EventArgs e) {
            Module1.AttachDesignerWnd();
        }

        protected void OnUndock(Object sender, EventArgs e) {
            Module1.DettachDesignerWnd();
        }

        protected void OnPreDisplayWinPosMnuItems(Object sender, EventArgs e) {
            // Computed each time the submenu opens, so exactly one of Docked and Floating is
            // checked and it matches Module1's current attach state.
            mnuDocked.Checked = Module1.IsDesignerWndAttached();
            mnuFloating.Checked = mnuDocked.Checked ? false : true;
        }

        protected void OnGraphOpenTestView(KNDesignMap designMap, string nodeId, EnumGraphMode mode, KNDesignMapView view, KNDesignMapView.enumOrientation orientation) {
            // Needs both a name and an automatic root. A name containing affecting is tested
            // first, so a name with both words gets the affecting format. The id is formatted with
            // the root id, and the tab title with the root node's ShortText.
            if (null != designMap.Name && null != designMap.AutomaticRoot) {
                string specificMapIdFormat = null;
                if (0 <= designMap.Name.IndexOf("affecting")) {
                    specificMapIdFormat = DMPWClient.LocalizedResourceManager().GetLocalizedString("FormatAffectingBlockDMName");
                } else if (0 <= designMap.Name.IndexOf("affected")) {
                    specificMapIdFormat = DMPWClient.LocalizedResourceManager().GetLocalizedString("FormatAffectedBlockDMName");
                }
                String specificMapId;
                String specificMapDisplayId;
                if (null != specificMapIdFormat) {
                    // Example: with root N7 whose ShortText is Pump, the id is the format applied
                    // to N7 and the title the format applied to Pump. A null ShortText makes both
                    // use N7.
                    String selectedNodeName = designMap.Nodes[designMap.AutomaticRoot].KNNode.ShortText;
                    if (null == selectedNodeName) {
                        selectedNodeName = designMap.AutomaticRoot;
                    }
                    specificMapId = string.Format(specificMapIdFormat, designMap.AutomaticRoot);
                    specificMapDisplayId = string.Format(specificMapIdFormat, selectedNodeName);
                } else {
                    // Names containing neither word use the map name as both the tab id and the
                    // title.
                    String designMapId = designMap.Name;
                    specificMapId = designMapId;
                    specificMapDisplayId = designMapId;
                }
                // FindKDMContainigTab matches graph names case-insensitively, and AddNewKDMTab
                // names the new graph after the id. Reopening the same test view therefore selects
                // the existing tab instead of adding another.
                TabPage tabPage = FindKDMContainigTab(specificMapId);
                if (null != tabPage) {
                    tabControlLeftSide.SelectedTab = tabPage;
                } else {
                    AddNewKDMTab(specificMapDisplayId, specificMapId, mode);
                }
                // The map is then loaded into m_currentObteNix, which AddNewKDMTab has set to the
                // new graph.
                m_currentObteNix.ClearGraph();
                m_currentObteNix.DesignMap = designMap;
                m_currentObteNix.Show(true, false);
                // Orientation is applied only together with a named view; with no view, the
                // graph's orientation is left as it is.
                if (null == view) {
                    m_currentObteNix.View = null;
                } else {
                    m_currentObteNix.View = view.Name;
                    m_currentObteNix.Orientation = orientation;
                }
                m_currentObteNix.Refresh(false);
                UpdateControlsByState();
            }
        }
        protected void OnGraphOpen(string designMapId, string selectedNodeId) {
            // Looks the map document up in the projects by map id; an unknown id does nothing.
            KNDocument doc = m_knSystem.GetProjects().GetDesignMapDocument(designMapId);
            if (null != doc) {
                OpenExistingDesignMap(doc, false);
                if (!string.IsNullOrEmpty(selectedNodeId)) {
                    // The node is selected only if the graph now current shows the requested map
                    // and contains that node.
                    if (designMapId == m_currentObteNix.DesignMap.ID &&
                    null != m_currentObteNix.DesignMap.Nodes[selectedNodeId] &&
                    null != m_currentObteNix.Selection) {
                        m_currentObteNix.Selection.SetSelection(selectedNodeId);
                    }
                }
            }
        }
        protected void OnGraphBeforePaste(object sender, KNDesignMap source, ref bool continueDefault) {
            // Only pastes from a map with the id ID_DM_VIEWER are handled here (C# string !=
            // compares values); any other source keeps the graph's default paste.
            if ("ID_DM_VIEWER" != source.ID) {
                continueDefault = true;
            } else {
                continueDefault = false;
                try {
                    // setup node refs before the call AddDesignmap
                    for (int i = 0; i < source.Nodes.Count; i++) {
                        KNDesignMapNode refNode = m_dmRef.Nodes[source.Nodes[i].ID];
                        if (null == refNode) {
                            return;
                        }
                        source.Nodes[i].KNNode = refNode.KNNode;
                    }
                    ObteNix.ObteNix graph = (ObteNix.ObteNix)sender;
                    // The rebound map is merged and saved, and the graph is resynchronized. Any
                    // exception is swallowed, and the default paste stays suppressed.
                    graph.DesignMap.AddDesignMap(source, true, null, false);
                    graph.DesignMap.Save();
                    graph.SyncGraphWithDesignmap();
                } catch (Exception) {
                }
            }
        }
        protected void OnGraphAfterEndTestView(object sender, KNDesignMap in_designMap, string in_currentNodeId, EnumGraphMode enumMode) {
            // Finds the tab whose graph is the sender by comparing window handles; reading Handle
            // creates the handle if it does not exist yet.
            if (null != in_designMap && null != sender && sender.GetType() == typeof(ObteNix.ObteNix)) {
                foreach (TabPage tabPage in tabControlLeftSide.TabPages) {
                    ObteNix.ObteNix graph;
                    graph = GetGraphControlFromPage(tabPage);
                    IntPtr obtenixSenderHandle = ((ObteNix.ObteNix)sender).Handle;
                    IntPtr currentPageObteNixHandle = graph.Handle;
                    if (obtenixSenderHandle == currentPageObteNixHandle) {
                        // The page is removed and its graph disposed, then a tab showing the same
                        // map id is selected if one exists. The loop breaks because the TabPages
                        // collection was changed during the foreach.
                        tabControlLeftSide.TabPages.Remove(tabPage);
                        graph.DisposeGraph();
                        TabPage sameDMPage = FindDesignMapContainigTab(in_designMap.ID);
                        if (null != sameDMPage) {
                            tabControlLeftSide.SelectedTab = sameDMPage;
                        }
                        break;
                    }
                }
            }
        }

        protected void OnGraphUpdate(KNDesignMap designMap) {
            ObteNix.ObteNix graph = m_currentObteNix;
            // Ignores updates for maps other than the current graph's.
            if (null != graph && designMap == graph.DesignMap) {
                UpdateControlsByState(false);
                if (KnNodePropertyPage1.Visible && null != KnNodePropertyPage1.ActiveNode) {
                    // If the node shown in the property page is gone, the page is cleared.
                    // Otherwise the page is refreshed when the map's revision is newer or the node
                    // type has changed. Example: page at revision 4 and map node at 5 refreshes;
                    // both at 4 with the same type leave the page alone.
                    KNDesignMapNode node = designMap.Nodes[KnNodePropertyPage1.ActiveNode.ID];
                    if (null == node) {
                        KnNodePropertyPage1.ActiveNode = null;
                    } else {
                        long rev = KnNodePropertyPage1.ActiveNode.CurrentRevision;
                        if (node.Revision > rev || node.KNNode.NodeType.ID != KnNodePropertyPage1.ActiveNode.NodeType.ID) {
                            KnNodePropertyPage1.UpdateData(node);
                        }
                    }
                }
            }
        }
        #endregion
        protected void OnBtnSyncClick(object sender, System.EventArgs e) {
            // Checked means locked. Turning sync off takes the current PW document as the new
            // master and rebuilds the viewer if it is on screen. Turning sync on keeps the viewer
            // on the old master.
            btnSync.Checked = btnSync.Checked ? false : true;
            UpdateBtnSyncState();
            if (false == btnSync.Checked) {
                m_currMaster = m_pwSelDocGuid;
                if (GetGraphControlFromPage(tabControlLeftSide.SelectedTab) == ObteNix1) {
                    AddDocumentDependencies(true);
                    UpdateControlsByState();
                }
            }
        }

        protected void OnBtnRefreshClick(object sender, System.EventArgs e) {

            ObteNix.ObteNix graph = GetGraphControlFromPage(tabControlLeftSide.SelectedTab);
            if (tabControlLeftSide.SelectedTab == null) {
                return;
            }
            // The viewer is rebuilt from the current PW selection. Any other graph clears the
            // property page, refreshes its map in test mode or updates the node cache, and then
            // re-runs the selection logic to refill the page.
            if (graph == ObteNix1) {
                m_currMaster = m_pwSelDocGuid;
                AddDocumentDependencies(true);
                UpdateControlsByState();
            } else {
                KnNodePropertyPage1.ActiveNode = null;
                if (graph.DesignMap.TestMode) {
                    graph.DesignMap.RefreshInTestMode();
                } else if (null != m_knSystem.GetNodeCache()) {
                    m_knSystem.GetNodeCache().Update();
                }
                OnGraphSelChange(graph.Selection);
            }
        }
        protected void OnBtnPrint(object sender, System.EventArgs e) {
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null != graph && null != graph.DesignMap) {
                // A new PrintDocument is created per click, with OnPrintPage drawing the pages;
                // printing starts only if the dialog returns OK.
                PrintDocument doc = new PrintDocument();
                doc.PrintPage += new PrintPageEventHandler(this.OnPrintPage);
                PrintDialog dialog = new PrintDialog();
                dialog.Document = doc;
                if (DialogResult.OK == dialog.ShowDialog()) {
                    doc.Print();
                }
            }
        }
        protected void OnTimerTick(Object sender, EventArgs e) {
            // An AutoSaveInterval of 0 turns auto-save off, and only design and view-only graphs
            // are considered.
            if (sender == m_timer && 0 != m_knSystem.AutoSaveInterval) {
                IEnumerator enumTabs = tabControlLeftSide.TabPages.GetEnumerator();

                while (enumTabs.MoveNext()) {
                    TabPage tabPage = (TabPage)enumTabs.Current;

                    ObteNix.ObteNix graph = GetGraphControlFromPage(tabPage);
                    if (null == graph) {
                        continue;
                    }
                    if (EnumGraphMode.DesignMode != graph.GraphMode && EnumGraphMode.ViewOnlyMode != graph.GraphMode) {
                        continue;
                    }
                    if (null != graph.DesignMap && null != graph.DesignMap.Document) {
                        // The counter restarts whenever a map has no unsaved changes, so it counts
                        // consecutive ticks with changes. With 1000 ms ticks and AutoSaveInterval
                        // 5, a changed map is committed after 300 ticks, about 300 seconds, and
                        // the counter starts again.
                        if (graph.DesignMapChanged == false) {
                            graph.EditTimeCounter = 0;
                        } else {
                            ++graph.EditTimeCounter;
                            if (m_knSystem.AutoSaveInterval * 60 <= graph.EditTimeCounter) {
                                graph.EditTimeCounter = 0;
                                // CommitKDM sets DesignMapChanged back to true on failure, so a
                                // failed save is retried after another full interval.
                                CommitKDM(graph);
                            }
                        }
                    }
                }
            }
        }
        protected void OnMainTabMouseUp(object sender, System.Windows.Forms.MouseEventArgs e) {
            // Only right clicks open the menu. The tab under the cursor is found by hit-testing
            // each tab rectangle and is stored in the menu's Tag, which the two close handlers
            // read through Parent.Tag. A click outside every tab leaves Tag null, and those
            // handlers then do nothing.
            if (MouseButtons.Right == e.Button) {
                TabPage tabPage4Menu = null;
                ContextMenu ctxtMenu = new ContextMenu();
                TabControl tabControl = (TabControl)sender;

                int idx = 0;
                if (0 < tabControl.TabPages.Count) {
                    do {
                        Rectangle rect = tabControl.GetTabRect(idx);
                        if (rect.Contains(e.X, e.Y)) {
                            tabPage4Menu = tabControl.TabPages[idx];
                            ctxtMenu.Tag = tabPage4Menu;
                        }
                        ++idx;
                    } while (idx < tabControl.TabPages.Count);
                }

                // cntVisGraphs counts visible pages other than the clicked one, so the close items
                // are enabled only if another visible tab would remain; two visible tabs give 1,
                // one gives 0. cntVisModGraphs counts visible design or view-only maps with
                // unsaved changes whose document is not the logical document, including the
                // clicked one.
                int cntVisGraphs = 0, cntVisModGraphs = 0;

                foreach (TabPage tabPage in tabControlLeftSide.TabPages) {
                    if (false == tabPage.Visible) {
                        continue;
                    }
                    if (tabPage != tabPage4Menu) {
                        ++cntVisGraphs;
                    }
                    ObteNix.ObteNix graph = (ObteNix.ObteNix)GetFirstControlOnPage(tabPage);
                    if (null != graph && null != graph.DesignMap && null != graph.DesignMap.Document
                        && "LOGICAL_DOCUMENT" != graph.DesignMap.Document.ID) {
                        if (EnumGraphMode.DesignMode == graph.GraphMode || EnumGraphMode.ViewOnlyMode == graph.GraphMode) {
                            if (graph.DesignMapChanged) {
                                ++cntVisModGraphs;
                            }
                        }
                    }
                }

                // Open Folder is enabled only when the clicked tab's map has a document other than
                // the logical document.
                bool aKDMofaPWfDocisOpened = false;
                ObteNix.ObteNix graphCurr = GetGraphControlFromPage(tabPage4Menu);
                if (null != graphCurr && null != graphCurr.DesignMap && null != graphCurr.DesignMap.Document) {
                    aKDMofaPWfDocisOpened = ("LOGICAL_DOCUMENT" == graphCurr.DesignMap.Document.ID) ? false : true;
                }

                ctxtMenu.MenuItems.Add(DMPWClient.LocalizedResourceManager().GetLocalizedString("mnuTabClose"), new EventHandler(OnMainTabMnuClose)).Enabled = (0 < cntVisGraphs) ? true : false;
                ctxtMenu.MenuItems.Add(DMPWClient.LocalizedResourceManager().GetLocalizedString("mnuTabCloseAllButThis"), new EventHandler(OnMainTabMnuCloseAllButThis)).Enabled = (0 < cntVisGraphs) ? true : false;
                ctxtMenu.MenuItems.Add(DMPWClient.LocalizedResourceManager().GetLocalizedString("mnuTabSaveAll"), new EventHandler(OnMainTabMnuSaveAll)).Enabled = (0 < cntVisModGraphs) ? true : false;
                // A MenuItem whose text is - is a separator in a WinForms ContextMenu.
                ctxtMenu.MenuItems.Add("-");
                ctxtMenu.MenuItems.Add(DMPWClient.LocalizedResourceManager().GetLocalizedString("mnuTabOpenFolder"), new EventHandler(OnMainTabMnuOpenFolder)).Enabled = aKDMofaPWfDocisOpened;
                // The menu point is the mouse position offset by the left tab control's position
                // within its parent.
                Point location = new Point(tabControlLeftSide.Left + e.X, tabControlLeftSide.Top + e.Y);
                ctxtMenu.Show(this, location);
            }
        }
        protected void OnMainTabMnuClose(object sender, System.EventArgs e) {
            // The page comes from the context menu's Tag, set in OnMainTabMouseUp.
            TabPage tabPageToClose = (TabPage)((MenuItem)sender).Parent.Tag;
            if (null != tabPageToClose) {
                TabPage selectedTabPage = tabControlLeftSide.SelectedTab;
                // OnTabItemClose receives only the tab control, so the page to close is selected
                // first. The page is removed only if the hook did not cancel, and the earlier
                // selection is restored if that page still exists.
                tabControlLeftSide.SelectedTab = tabPageToClose;
                CancellableEventArgs args = new CancellableEventArgs();
                OnTabItemClose(tabControlLeftSide, args);
                if (false == args.Cancel) {
                    tabControlLeftSide.TabPages.Remove(tabPageToClose);
                }
                if (tabControlLeftSide.TabPages.Contains(selectedTabPage)) {
                    tabControlLeftSide.SelectedTab = selectedTabPage;
                }
            }
        }
        protected void OnMainTabMnuCloseAllButThis(object sender, System.EventArgs e) {
            TabPage tabPageToKeep = (TabPage)((MenuItem)sender).Parent.Tag;
            if (null != tabPageToKeep) {
                // Pages are collected first because removing pages while enumerating TabPages
                // would break the enumeration. Hidden pages and the kept page are skipped.
                ArrayList tabPagesToClose = new System.Collections.ArrayList();
                foreach (TabPage tabPage in tabControlLeftSide.TabPages) {
                    if (tabPage != tabPageToKeep && tabPage.Visible) {
                        tabPagesToClose.Add(tabPage);
                    }
                }

                TabPage selectedTabPage = tabControlLeftSide.SelectedTab;

                // One args object is shared by all closes: Cancel is reset for each page, while
                // ApplyToAll keeps whatever the hook last set. A cancel with ApplyToAll stops the
                // loop; a cancel without it only keeps that page.
                TabStripActionEventArgsExt args = new TabStripActionEventArgsExt();
                args.ApplyToAll = false;
                args.DoCommit = true;
                args.Type = CheckInType.me_Explicit;

                foreach (TabPage tabPage in tabPagesToClose) {
                    tabControlLeftSide.SelectedTab = tabPage;

                    args.Cancel = false;
                    OnTabItemClose(tabControlLeftSide, args);
                    if (args.Cancel) {
                        if (args.ApplyToAll) {
                            break;
                        }
                    } else {
                        tabControlLeftSide.TabPages.Remove(tabPage);
                    }
                }
                if (tabControlLeftSide.TabPages.Contains(selectedTabPage)) {
                    tabControlLeftSide.SelectedTab = selectedTabPage;
                }
            }
        }
        protected void OnMainTabMnuSaveAll(object sender, System.EventArgs e) {
            // Applies the same filters as the tab menu's modified count: a visible page, not the
            // logical document, design or view-only mode, and unsaved changes.
            foreach (TabPage tabPage in tabControlLeftSide.TabPages) {
                if (false == tabPage.Visible) {
                    continue;
                }
                ObteNix.ObteNix graph = GetGraphControlFromPage(tabPage);
                if (null != graph && null != graph.DesignMap && null != graph.DesignMap.Document
                && "LOGICAL_DOCUMENT" != graph.DesignMap.Document.ID) {
                    if (EnumGraphMode.DesignMode == graph.GraphMode || EnumGraphMode.ViewOnlyMode == graph.GraphMode) {
                        if (graph.DesignMapChanged) {
                            CommitKDM(graph);
                        }
                    }
                }
            }
        }

        /// <summary>Add a data shortcut model block linked to the block <c>masterId</c>.</summary>
        /// <returns>The node id of the added model block</returns>
        protected string AddCivilModelNode(SortedList addedNodeList, string masterId, int nesting, int modelId, string modelName, CivilDataShortcut.DataShortcut ds) {
            // Requires a non-null list, a non-null master id and a non-empty model name; otherwise
            // ArgumentException is thrown at the end.
            if (null != addedNodeList && null != masterId && (!String.IsNullOrEmpty(modelName))) {
                // The node id is the model node id for the master and model, plus | and then the
                // shortcut name, or the model name when there is no shortcut. An id already in
                // addedNodeList is returned without adding a node or link, so a repeated model
                // keeps a single block.
                string nodeId = Module1.getModelNodeId(masterId, modelId) + "|" + ((null != ds) ? ds.Name : modelName);
                if (addedNodeList.Contains(nodeId)) {
                    return nodeId;
                }
                KNDesignMapNode dmNode;

                // The legacy object refers to the master id and takes m_logicalDoc as its offline
                // document.
                KNLegacyObject legacyObject = new KNLegacyObject();
                legacyObject.LegacyObjectType = m_legacyType;
                legacyObject.Reference = masterId;
                legacyObject.SetOfflineDocument(m_logicalDoc);

                KNNode node = new KNNode(true);
                node.ShortText = (null != ds) ? ds.Name : modelName;
                node.OwnerID = KNSystem.UnassignedDBID;
                node.LegacyObject = legacyObject;
                node.LegacyObjectDocRevision = "";
                // Node and link types come from the repository cast to PWUtil.PWRepository; any
                // other repository type makes the cast throw InvalidCastException.
                node.NodeType = ((PWUtil.PWRepository)m_knSystem.Repository).GetDataShortcutModelNodeType();

                dmNode = new KNDesignMapNode(nodeId, 0);
                dmNode.KNNode = node;
                dmNode.DesignMap = m_dmRef;
                if (null != ds) {
                    // With a shortcut, the display text is its type name and name joined by a
                    // dash, and the block color is fixed per shortcut type. Unlisted types get the
                    // same color as model nodes without a shortcut.
                    node.DisplayText = ds.Type.ToString() + " - " + ds.Name;
                    switch (ds.Type) {
                        case CivilDataShortcut.DataShortcutType.Alignments:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(206, 250, 255);
                            break;
                        case CivilDataShortcut.DataShortcutType.Corridors:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(150, 171, 224);
                            break;
                        case CivilDataShortcut.DataShortcutType.SuperelevationAOR:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(201, 159, 221);
                            break;
                        case CivilDataShortcut.DataShortcutType.MassHaulDiagram:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(168, 224, 181);
                            break;
                        case CivilDataShortcut.DataShortcutType.MassHaulPushHaulLine:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(255, 249, 198);
                            break;
                        case CivilDataShortcut.DataShortcutType.Model:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(220, 220, 220);
                            break;
                        case CivilDataShortcut.DataShortcutType.Surfaces:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(156, 175, 173);
                            break;
                        default:
                            dmNode.DisplayProperty.BlockColor = Color.FromArgb(210, 213, 193);
                            break;
                    }
                } else {
                    // Example: model 3 named Base gives the display text Model: 3 - Base.
                    node.DisplayText = "Model: " + modelId.ToString() + " - " + modelName;
                    dmNode.DisplayProperty.BlockColor = Color.FromArgb(210, 213, 193);
                }
                dmNode.DisplayProperty.GradientColor = Color.White;
                dmNode.DisplayProperty.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                dmNode.DisplayProperty.ShowGradient = true;
                dmNode.DisplayProperty.ShowRevsion = false;
                // The node is added to the reference map and recorded in addedNodeList with its
                // nesting level as the value. A link then runs from the model node to the master.
                m_dmRef.Nodes.Add(dmNode);
                addedNodeList.Add(nodeId, nesting);

                KNLink link = new KNLink();
                link.LinkType = ((PWUtil.PWRepository)m_knSystem.Repository).GetDataShortcutModelLinkType();
                link.FromNodeID = nodeId;
                link.ToNodeID = masterId;
                m_dmRef.Links.AddReferenceEx(link);

                return nodeId;
            }
            throw new ArgumentException();
        }
        /// <summary>
        /// Add a page to a TabControl
        /// </summary>
        /// <param name="tabControl">TabControl to add the page to</param>
        /// <param name="pageContents">The contents for the page</param>
        /// <param name="title">Title of the page</param>

        unsafe protected void AddPage(System.Windows.Forms.TabControl tabControl, System.Windows.Forms.Control pageContents, char* title) {
            // title must point to a null-terminated character buffer that stays valid for the
            // call. new string(char*) reads up to the first null character, and the result is used
            // as the resource key for the tab text.
            var tabPage = new TabPage();
            tabPage.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString(new string(title));
            tabPage.Controls.Add(pageContents);
            tabControl.Controls.Add(tabPage);
        }

        /// <summary>
        /// Returns the first control on a tabpage.
        /// </summary>
        /// <param name="tabPage">A tab page</param>
        /// <returns>First Control on page, or <code>null</code> if page has no controls or <code>tabPage</code> is <code>null</code>;</returns>
        protected Control GetFirstControlOnPage(TabPage tabPage) {
            // A null page or a page without controls gives null. Otherwise the child at index 0 is
            // returned, which for tabs built by AddNewKDMTab is the graph itself.
            if (tabPage == null) {
                return null;
            }

            System.Windows.Forms.Control.ControlCollection controlList = tabPage.Controls;
            if (controlList.Count == 0) {
                return null;
            }
            return controlList[0];
        }

        /// <summary>
        /// Returns the first control on a tabpage.
        /// </summary>
        /// <param name="tabControl">A tab control</param>
        /// <param name="nPage">Page number</param>	
        /// <returns>First Control on page, or <code>null</code> if page has no controls or <code>nPage</code> is invalid for the <code>tabControl</code>;
        /// if <code>tabControl</code> is <code>null</code> returns <code>null</code>;</returns>
        protected Control GetFirstControlOnPage(TabControl tabControl, int nPage) {
            // Out-of-range indexes give null, including SelectedIndex -1 when no tab is selected.
            if (tabControl != null && nPage >= 0 && nPage < tabControl.TabCount) {
                return GetFirstControlOnPage(tabControl.TabPages[nPage]);
            }
            return null;
        }

        /// <summary>
        /// Returns ObteNix controls from a tab page
        /// </summary>
        /// <param name="tabPage">A tab page of a <see cref="System.Windows.Forms.TabControl"/></param>
        /// <returns>Null if not a graph control, otherwise a <see cref="ObteNix.ObteNix"/></returns>
        protected ObteNix.ObteNix GetGraphControlFromPage(TabPage tabPage) {
            Control maybeGraph = GetFirstControlOnPage(tabPage);
            if (null == maybeGraph) {
                return null;
            }
            // The type check is exact, so a control of a class derived from ObteNix.ObteNix also
            // yields null.
            if (typeof(ObteNix.ObteNix) != maybeGraph.GetType()) {
                return null;
            }
            return (ObteNix.ObteNix)maybeGraph;
        }

        protected int GetNestingLevel() {
            // A block filter depth above 0 is used as is; anything else, or no filter at all,
            // becomes int.MaxValue. Example: depth 3 gives 3, and depth 0 gives int.MaxValue.
            int nestLevel = int.MaxValue;
            DmWpfControls.BlockFilterTabControl blockFilter = this.blockFilter2;
            if (null != blockFilter) {
                nestLevel = blockFilter.Depth;
                nestLevel = (0 < nestLevel) ? nestLevel : int.MaxValue;
            }
            return nestLevel;
        }

        protected override void Dispose(bool disposing) {
            // Standard dispose pattern: managed cleanup runs only when disposing, and the finally
            // makes sure the base class is disposed even if ReleaseResources throws.
            if (disposing) {
                try {
                    this.ReleaseResources();
                } finally {
                    base.Dispose(true);
                }
            } else {
                base.Dispose(false);
            }
        }

        private void ReleaseResources() {
            // Disposing the designer container also disposes m_timer, which was created with it.
            // The reference map is cast to IDisposable, so KNDesignMap must implement it or the
            // cast throws.
            System.ComponentModel.IContainer container = components;
            if (container != null) {
                container.Dispose();
            }
            KNDesignMap dmRef = m_dmRef;
            if (null != dmRef) {
                ((IDisposable)dmRef).Dispose();
            }
        }

        /// <summary>
        /// Setup the connection to Pw.
        /// </summary>
        protected unsafe bool SetupSystem() {
            // The timer, and with it auto-save, starts only when the connection to the active data
            // source is set up; on failure nothing else changes.
            bool setupOk = SetupConnection(Module1.aaApi_GetActiveDatasource());
            if (false == setupOk) {
                return false;
            }
            m_timer.Enabled = true;
            return true;
        }

        #endregion // protected methods

        #region periodic update methods
        /// <summary>Update all necessary controls (such a tool bar bar, logo, button etc.
        /// based on the current state. This method doesn't re-compute the states
        /// </summary>
        /// 
        protected void UpdateControlsByState() {
            // The parameterless form always passes true.
            UpdateControlsByState(true);
        }

        protected void UpdateDesignViewBackColor() {
            // Only the viewer graph's background follows the sync state: a fixed tint while locked
            // and white otherwise. Other graphs are left alone.
            if (GetFirstControlOnPage(tabControlLeftSide, tabControlLeftSide.SelectedIndex) == ObteNix1) {
                Color backColor = Color.White;
                if (btnSync.Checked)
                    backColor = Color.FromArgb(230, 230, 255);
                ObteNix1.BackColor = backColor;
            }
        }
        #endregion // periodic update methods

        #region main methods
        /// <summary>Open the KDM designated by its PW id.
        /// </summary>
        /// <param name="datasource">The database name where project is located. It may be empty in case of filebases systems</param>
        /// <param name="projectId">PW project id.</param>
        /// <param name="documentId">PW doc id.</param>
        /// 

        public KNDesignMap OpenExistingDesignMap(string datasource, Int32 projectId, Int32 documentId, bool readOnly) {
            try {
                // The PW selection is updated first. If UpdateByPWSelection returns false, a
                // message box shows the cannot-open warning and null is returned. Any exception is
                // swallowed and also yields null.
                if (UpdateByPWSelection(datasource, projectId, documentId)) {
                    return OpenExistingDesignMap(readOnly);
                } else {
                    PWUtil.PWWrapper.ShowMessageBox(MessageBoxButtons.OK, "warningCannotOpenKDMDifferentDS", MessageBoxIcon.Error);
                    return null;
                }
            } catch (Exception) {
            }
            return null;
        }

        protected void UpdateArrowBtns() {
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null != graph) {
                // Exactly one button is checked when the orientation is one of the four
                // directions; any other value leaves all four unchecked.
                bool up = (KNDesignMapView.enumOrientation.Up == graph.Orientation) ? true : false;
                bool down = KNDesignMapView.enumOrientation.Down == m_currentObteNix.Orientation ? true : false;
                bool left = KNDesignMapView.enumOrientation.Left == m_currentObteNix.Orientation ? true : false;
                bool right = KNDesignMapView.enumOrientation.Right == m_currentObteNix.Orientation ? true : false;
                btnUp.Checked = up;
                btnDown.Checked = down;
                btnLeft.Checked = left;
                btnRight.Checked = right;
            }
        }

        protected void AddNewKDMTab(string name, string id, EnumGraphMode mode) {
            // The new graph copies most of ObteNix1's designer settings, but it starts without a
            // map, uses the given mode and is named after id, which FindKDMContainigTab matches
            // later.
            ObteNix.ObteNix graph = new ObteNix.ObteNix();
            graph.AllowGroup = true;
            graph.AllowLabelEdit = false;
            graph.AllowTest = true;
            graph.AutoHighlightSelection = true;
            graph.Closure = null;
            graph.CompactMode = false;
            graph.DesignMap = null;
            graph.DesignMapChanged = false;
            graph.Dock = System.Windows.Forms.DockStyle.Fill;
            graph.Filter = null;
            graph.GraphMode = mode;
            graph.GroupLayOut = false;
            graph.IsReadOnly = false;
            graph.Location = new System.Drawing.Point(1, 1);
            graph.ManualEdit = false;
            graph.Name = id;
            graph.Orientation = KNDesignMapView.enumOrientation.Up;
            graph.OwnerDraw = false;
            graph.SelectMode = EnumSelectMode.SelectNormal;
            graph.ShowBirdView = false;
            graph.ShowLinkText = true;
            graph.ShowScrollBar = true;
            graph.ShowToolTip = true;
            graph.Size = new System.Drawing.Size(213, 451);
            graph.TabIndex = 2;
            graph.View = "";

            // Besides the shared zoom, property, selection and bird-view handlers, the new graph
            // is wired to the open, test view, drag-drop, paste, end-test-view and map-update
            // handlers. It is not wired to the hidden-blocks or search-results events that
            // ObteNix1 uses.
            graph.AfterZoomView += new ObteNix.ObteNix.AfterZoomViewEventHandler(this.OnGraphAfterZoomView);
            graph.ShowPropertyPage += new ObteNix.ObteNix.ShowPropertyPageEventHandler(this.OnGraphShowPropertyPage);
            graph.SelectionChange += new ObteNix.ObteNix.SelectionChangeEventHandler(this.OnGraphSelChange);
            graph.Open += new ObteNix.ObteNix.OpenEventHandler(this.OnGraphOpen);
            graph.OpenTestView += new ObteNix.ObteNix.OpenTestViewEventHandler(this.OnGraphOpenTestView);
            graph.DragDrop += new ObteNix.ObteNix.DragDropEventHandler(this.OnGraphDragDrop);
            graph.OnBeforePaste += new ObteNix.ObteNix.OnBeforePasteEventHandler(this.OnGraphBeforePaste);
            graph.AfterEndTestView += new ObteNix.ObteNix.AfterEndTestViewEventHandler(this.OnGraphAfterEndTestView);
            graph.DesignMapUpdate += new ObteNix.ObteNix.DesignMapUpdateEventHandler(this.OnGraphUpdate);
            graph.BirdViewToggled += new ObteNix.ObteNix.BirdViewToggledEventHandler(this.OnBirdViewToggled);
            // m_currentObteNix points at the new graph before the tab is added and selected, so
            // callers such as OnGraphOpenTestView can load a map into it right after this call.
            m_currentObteNix = graph;
            TabPage tabPageTest = new TabPage();
            tabPageTest.MouseUp += new MouseEventHandler(this.OnMainTabMouseUp);
            tabPageTest.Controls.Add(graph);
            tabControlLeftSide.Controls.Add(tabPageTest);
            tabControlLeftSide.SelectedTab = tabPageTest;
        }

        protected void SetupCurrentObteNix() {
            // Re-points the current graph at the selected tab's first control; the property page
            // is cleared before anything else is rebound.
            m_currentObteNix = (ObteNix.ObteNix)GetFirstControlOnPage(tabControlLeftSide.SelectedTab);
            KnNodePropertyPage1.ActiveNode = null;
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null == graph) {
                // Without a graph, the block filter, the search control and the node cache watch
                // are all unbound.
                blockFilter2.AppList = null;
                blockFilter2.Initialize(null, m_knSystem);
                Search1.DesignMap = null;
                m_knSystem.GetNodeCache().SetNodeWatch(null);
            } else {
                if (graph == ObteNix1) {                   // i.e. if current window is the design interface
                    blockFilter2.AppList = m_appList;
                } else {
                    blockFilter2.AppList = null;
                }
                // Filter info is taken from the graph only when both its closure and filter are
                // set; otherwise depth 0 and no maps are used. The hidden list is pushed after
                // Initialize, so it applies to the map the filter has just been given.
                if (null != m_currentObteNix.Closure && null != m_currentObteNix.Filter) {
                    blockFilter2.SetKDMFilterInfo(m_currentObteNix.Filter.Depth, m_currentObteNix.Filter.Maps);
                } else {
                    blockFilter2.SetKDMFilterInfo(0, null);
                }
                blockFilter2.Initialize(m_currentObteNix.DesignMap, m_knSystem);
                blockFilter2.SetHiddenNodes(m_currentObteNix.get_EnforceHiddenBlocks(true), true);
                Search1.DesignMap = m_currentObteNix.DesignMap;
                // The node cache watch follows the current map's nodes, or is cleared when the map
                // or its node list is null.
                if (null != m_currentObteNix.DesignMap && null != m_currentObteNix.DesignMap.Nodes) {
                    m_knSystem.GetNodeCache().SetNodeWatch(m_currentObteNix.DesignMap.Nodes);
                } else {
                    m_knSystem.GetNodeCache().SetNodeWatch(null);
                }
                // Finally, the selection logic refills or clears the property page for the new
                // graph.
                OnGraphSelChange(m_currentObteNix.Selection);
            }
        }

        protected void CommitKDM(ObteNix.ObteNix graphCtl) {
            if (null != graphCtl.DesignMap) {
                try {
                    // The saving message is set, and Update() paints it immediately, so it is
                    // visible while the save blocks the UI thread.
                    graphCtl.StatusMessage = DMPWClient.LocalizedResourceManager().GetLocalizedString("lblSavingKDM");
                    graphCtl.Update();
                } catch (Exception) {
                    graphCtl.StatusMessage = "";
                }

                try {
                    graphCtl.StatusMessage = "";
                    // The changed flag is cleared before Save and again after a successful Commit;
                    // then the map's document, if any, commits its change.
                    graphCtl.DesignMapChanged = false;
                    graphCtl.DesignMap.Save();

                    if (graphCtl.DesignMap.Commit()) {
                        graphCtl.DesignMapChanged = false;
                    }

                    if (null != graphCtl.DesignMap.Document) {
                        graphCtl.DesignMap.Document.CommitChange("");
                    }
                } catch (Exception ex) {
                    // On failure the flag goes back to true, so OnTimerTick and Save All still
                    // treat the map as unsaved, and the error message is shown.
                    try {
                        // the setter saves the map again, which may be what failed
                        graphCtl.DesignMapChanged = true;
                    } catch (Exception) {
                    }
                    graphCtl.StatusMessage = "";
                    graphCtl.Update();
                    PWUtil.PWWrapper.ShowErrorMessage(ex.Message);
                }

                // Toolbar state is refreshed only when the saved graph is the current one.
                if (graphCtl == m_currentObteNix) {
                    UpdateControlsByState();
                }
            }
        }

        protected void CommitKDM() {
            ObteNix.ObteNix graph = m_currentObteNix;
            if (null != graph) {
                CommitKDM(graph);
            }
        }

        // Add blocks and edges from a document (which is a template map)
        protected bool AddTemplate(KNDocument templDoc) {
            FrmSelectPWDocumentsToCopy dialog;
            KNDesignMap templateMap;
            KNDesignMapNodeGroup dmGroup = null;

            // Works only on a current graph in design mode that has a map; otherwise it returns
            // false.
            if (null != templDoc) {
                ObteNix.ObteNix graph = m_currentObteNix;
                if (null != graph && null != graph.DesignMap && ObteNix.EnumGraphMode.DesignMode == m_currentObteNix.GraphMode) {
                    templateMap = new KNDesignMap();
                    // The template document is brought to its latest version before loading. A
                    // template containing any group node is rejected with an error, and nothing is
                    // added.
                    m_knSystem.Repository.GetLatestVersion(templDoc, true);
                    templateMap.Load(templDoc);
                    // the template must not contain groups
                    int iNode = 0;
                    if (0 < templateMap.Nodes.Count) do {
                            if (templateMap.Nodes[iNode].KNNode.NodeType.IsGroup) {
                                PWUtil.PWWrapper.ShowErrorMessage("ErrGroupsInTemplate");
                                return false;
                            }
                            iNode++;
                        } while (iNode < templateMap.Nodes.Count) ;

                    dialog = new FrmSelectPWDocumentsToCopy(m_currentObteNix.DesignMap.Project);
                    dialog.m_system = m_knSystem;

                    System.Collections.Hashtable idTranslator = null;
                    // If SetDesignMap accepts the template, the user must confirm the dialog with
                    // OK. Selected documents are cloned into the target project, and the returned
                    // table translates their ids when the template is merged. Without selections,
                    // or when SetDesignMap returns false, the ids stay untranslated.
                    if (dialog.SetDesignMap(templateMap, false)) {
                        if (DialogResult.OK != dialog.ShowDialog()) {
                            return false;
                        }

                        if (0 != dialog.m_selectedDocuments.Count) {
                            idTranslator = CloneTemplateDocuments(dialog.m_selectedDocuments, dialog.GetTargetProject());
                        }
                    }

                    // AddDesignMap returns the group created for the template. A Common Practice
                    // block placed at (0, 0) supplies the graph group, whose id replaces the
                    // group's id; the block is given the template's display name and a new
                    // version.
                    dmGroup = m_currentObteNix.DesignMap.AddDesignMap(templateMap, false, idTranslator, false);
                    // A dm group gets created when a template is read and added in the above step.
                    // Update the new dm group with document information
                    PointF pt = new PointF(0f, 0f);
                    KNGGroup knGroup = (KNGGroup)m_currentObteNix.PlaceBlock("Common Practice", false, pt);
                    // Replace the above group information with right info
                    dmGroup.ID = knGroup.ID;
                    knGroup.KNNode.ShortText = templDoc.DisplayName;
                    knGroup.KNNode.CreateNewVersion(false, new System.Collections.ArrayList());
                    // The node and group entries are removed and re-added under the new id before
                    // the graph is redrawn; reassigning View to its own value re-runs its setter.
                    m_currentObteNix.DesignMap.Nodes.Remove(dmGroup.ID);
                    m_currentObteNix.DesignMap.Nodes.Add(dmGroup.ID, false);
                    // Replace the design map node
                    m_currentObteNix.DesignMap.NodeGroups.Remove(dmGroup);
                    m_currentObteNix.DesignMap.NodeGroups.Add(ref dmGroup);
                    m_currentObteNix.Show(true, true);
                    m_currentObteNix.View = m_currentObteNix.View;
                    return true;
                }
            }
            return false;
        }

        protected bool AddLinkedDesigBlock(KNDocument document, KNNode node) {
            if (null != document) {
                ObteNix.ObteNix graph = m_currentObteNix;
                // Only a design-mode current graph with a map accepts the document.
                if (null != graph && null != graph.DesignMap && ObteNix.EnumGraphMode.DesignMode == m_currentObteNix.GraphMode) {
                    // The document's project root must match the map's project root; a null root
                    // is rejected with the same error.
                    String docRoot = m_knSystem.Repository.GetProjectRootID(document.Project);
                    if (null == docRoot || docRoot != m_knSystem.Repository.GetProjectRootID(m_currentObteNix.DesignMap.Project)) {
                        PWUtil.PWWrapper.ShowErrorMessage("errDifferentRootProject");
                        return false;
                    }
                    // check if design block (block which has a link to a pw document exist)
                    if (0 != m_currentObteNix.DesignMap.Nodes.Count) {
                        // A document already linked through the same legacy object type is not
                        // added again: the existing block is selected, an error names both, and
                        // false is returned.
                        foreach (KNDesignMapNode dNode in m_currentObteNix.DesignMap.Nodes) {
                            // skip node if blank
                            if (null == dNode.KNNode) {
                                continue;
                            }
                            if (null != dNode.LegacyObject && dNode.LegacyObject.LegacyObjectType.ID == m_legacyType.ID) {
                                if (null != dNode.LegacyObject.Document && dNode.LegacyObject.Document.ID == document.ID) {
                                    m_currentObteNix.Selection.SetSelection(dNode.KNNode.ID);
                                    PWUtil.PWWrapper.ShowErrorMessage(string.Format(DMPWClient.LocalizedResourceManager().GetLocalizedString("errLinkedDocumentAlreadyExists"),
                                        document.Name, dNode.KNNode.ShortText ));
                                    return false;
                                }
                            }
                        }
                    }

                    // If the node is not specified, the block will be created from the document.
                    // The new node will be created and added to the graph.
                    string KDMId = m_currentObteNix.DesignMap.Document.ID;
                    KNNode newNode;

                    // Four cases follow. With no node, a new block is created from the document. A
                    // node without a legacy object is linked in place. A node already linked to
                    // this document returns false. A node linked elsewhere leads to a new block
                    // that is then linked to that node.
                    newNode = node;
                    if (null != node && null != node.LegacyObject) {
                        // if old object is a linked PW document to the same Id as the document then return
                        if (node.LegacyObject.LegacyObjectType.ID ==
                            m_legacyType.ID && node.LegacyObject.Document.ID == document.ID) {
                            return false;
                        }
                        // link the passed node to the new document object
                        newNode = null;
                    }
                    // The legacy object points at the document and uses the current map's document
                    // id as its reference.
                    KNLegacyObject legacyObject = new KNLegacyObject();
                    legacyObject.Document = document;
                    legacyObject.LegacyObjectType = m_legacyType;
                    legacyObject.Reference = KDMId;
                    if (null == newNode) {
                        if (null == legacyObject) {
                            return false;
                        }
                        // A new node takes the default node type, the document as its owner, and
                        // the document's names. It also receives answers to any OnCreate actions
                        // defined for that type.
                        newNode = new KNNode();
                        KNNodeType defNodeType = KNSystem.DefaultLegacyObjectType.GetDefaultNodeType();
                        if (null != defNodeType) {
                            newNode.NodeType = defNodeType;
                        }
                        newNode.OwnerID = document.ID;
                        newNode.LegacyObject = legacyObject;
                        newNode.ShortText = document.Name;
                        newNode.DisplayText = document.DisplayName;
                        newNode.LegacyObjectDocRevision = "";
                        ArrayList actions;
                        actions = m_knSystem.GetActions().GetActionsForNode(defNodeType.ID, "OnCreate");
                        if (null != actions && 0 < actions.Count) {
                            String sEmpty = "";
                            newNode.ActionAnswers =
                                m_knSystem.GetActions().GetActionAnswers(actions, m_currentObteNix.DesignMap, sEmpty, sEmpty);
                        }
                    } else if (null != node && newNode == node) {
                        // In-place linking creates a new version, adds the node to the map, sets
                        // the map entry's revision to the node's latest, and flags the map as
                        // changed. A failed version or a negative index returns false.
                        newNode.LegacyObject = legacyObject;
                        newNode.LegacyObjectDocRevision = "";
                        // step 1
                        if (false == newNode.CreateNewVersion(false, new ArrayList())) {
                            return false;
                        }
                        // step 2
                        int idx = m_currentObteNix.DesignMap.Nodes.AddNode(newNode);
                        if (0 > idx) {
                            return false;
                        }
                        // step 3
                        m_currentObteNix.DesignMap.Nodes[idx].Revision = newNode.LatestRevision;
                        // step 4
                        m_currentObteNix.DesignMapChanged = true;
                        return true;
                    }

                    if (null != node && newNode != node) {
                        // at this point newNode is an offline node: just
                        // linked to different PW object; therefore we need to 
                        // re-link it the node to the PW document
                        m_currentObteNix.Selection.SetSelection(node.ID);
                        // PlaceBlockAndLink uses the selection as its anchor, which is why the old
                        // node is selected just before the call.
                        return m_currentObteNix.PlaceBlockAndLink(newNode, false);
                    }

                    PointF pt = new PointF(-1f, -1f);
                    // A null result from PlaceBlock counts as not added; if the node already has
                    // an assigned id, it is selected instead.
                    bool addedRet = null != m_currentObteNix.PlaceBlock(newNode, false, pt) ? true : false; // new, deleted or just linked
                    if (!addedRet && KNSystem.UnassignedDBID != newNode.ID) {
                        m_currentObteNix.Selection.SetSelection(newNode.ID);
                    }
                    return addedRet;
                }
            }
            return false;
        }

        protected TabPage FindKDMContainigTab(string strId) {
            foreach (TabPage tabPage in tabControlLeftSide.TabPages) {
                ObteNix.ObteNix graph = GetGraphControlFromPage(tabPage);
                // ToUpper is applied to both sides, so Map-A matches MAP-a; ObteNix1 is matched by
                // its own name, ObteNix1.
                if (null != graph && (graph.Name.ToUpper()) == (strId.ToUpper())) {
                    return tabPage;
                }
            }
            return null;
        }

        protected TabPage FindDesignMapContainigTab(string strID) {
            foreach (TabPage tabPage in tabControlLeftSide.TabPages) {
                ObteNix.ObteNix graph = GetGraphControlFromPage(tabPage);
                // Unlike FindKDMContainigTab, this compares the map ID exactly and
                // case-sensitively.
                if (null != graph && graph.DesignMap.ID == strID) {
                    return tabPage;
                }
            }
            return null;
        }

        protected void ExportDMViewToKDM() {

            ObteNix.ObteNix graph = GetGraphControlFromPage(tabControlLeftSide.SelectedTab);

            // make sure the active page is the DM viewer local active page
            if (graph == ObteNix1) {
                // if the map has nodes as this is the viewer draw it otherwise ignore
                if (0 != ObteNix1.DesignMap.Nodes.Count) {
                    // Only a viewer map with at least one node is exported, as a new design map
                    // built from ObteNix1's map.
                    CreateNewDesignMap(ObteNix1.DesignMap);
                }
            }
        }

        /// <summary>Respond to the event that the PW selection (document, project or datasource)
        /// </summary>
        /// <param name="datasource">New datasource, might be empty</param>
        /// <param name="projectId">Id of the new project</param>
        /// <param name="documentId">Id of the new document</param>
        /// 
        public void OnPWSelChange(string datasource, Int32 projectId, Int32 documentId) {
            // The viewer is rebuilt for the new document only when UpdateByPWSelection returns
            // true, the sync button is unlocked and the viewer tab is selected. Controls are
            // refreshed in every case.
            bool firstSelDifferent = UpdateByPWSelection(datasource, projectId, documentId);
            if (GetFirstControlOnPage(tabControlLeftSide.SelectedTab) == ObteNix1) {
                // if not sync'ed then make the designer sync
                if (firstSelDifferent && false == btnSync.Checked) {
                    m_currMaster = m_pwSelDocGuid;
                    // display the document that has changed
                    AddDocumentDependencies(true);
                }
                UpdateDesignViewBackColor();
            }
            UpdateControlsByState(true);
        }

        public void UpdateBtnSyncState() {
            // A resource manager is created on each call to fetch the locked or unlocked image,
            // and the viewer's background color is updated to match.
            ComponentResourceManager resources = new ComponentResourceManager(typeof(DesignerPane));
            if (btnSync.Checked) {
                btnSync.Image = ((System.Drawing.Image)(resources.GetObject("btnSync.Locked.Image")));
                btnSync.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("ToolBarBtnSyncLocked");
            } else {
                btnSync.Image = ((System.Drawing.Image)(resources.GetObject("btnSync.Image")));
                btnSync.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("ToolBarBtnSyncUnLocked");
            }
            UpdateDesignViewBackColor();
        }

        public KNSystem GetKNSystem() {
            return m_knSystem;
        }

        public unsafe bool PrepareDeleteMapFiles(System.Collections.ArrayList mapList) {
            // With nothing to delete, or no connection, it returns true without validation, and
            // the stored ids and count stay as they were. Otherwise the count is stored, each
            // entry is cast to string and copied into an array, and ValidateDeleteMaps fills
            // m_numIdsForDelete; a failed validation shows an error and returns false.
            if (null != mapList && 0 != mapList.Count) {
                if (IsConnected(0)) {
                    m_numIdsForDelete = null;
                    m_nMapsPreparedForDelete = mapList.Count;
                    int i;
                    string[] documentNames = new string[mapList.Count];
                    i = 0;
                    if (0 < mapList.Count) do {
                            documentNames.SetValue((string)mapList[i], i);
                            i++;
                        } while (i < mapList.Count);
                    if (m_knSystem.GetClient().ValidateDeleteMaps(documentNames, ref m_numIdsForDelete) == false) {
                        PWUtil.PWWrapper.ShowErrorMessage("ErrDeleteKDMLinksExists");
                        return false;
                    }
                    return true;
                }
                return true;
            }
            return true;
        }

        public bool HandleDeleteMapFiles(ArrayList undeletedMapList) {
            KNLegacyObject[] pObjs = null;
            // Must follow PrepareDeleteMapFiles. If any map was left undeleted, nothing is removed
            // and false is returned. The partial-delete error appears only when the undeleted
            // count differs from the prepared count: 3 prepared with 1 undeleted shows it, while 3
            // undeleted does not.
            if (0 != undeletedMapList.Count) {
                if (m_nMapsPreparedForDelete != undeletedMapList.Count) {
                    PWUtil.PWWrapper.ShowErrorMessage("ErrPostDeleteKDMPartial");
                }
                m_numIdsForDelete = null;
                m_nMapsPreparedForDelete = 0;
                return false;
            }

            // finally delete the files from the database
            pObjs = null;
            // Otherwise the stored ids are removed and the stored state is cleared whatever the
            // result. Every returned legacy object has BreakLink(null) called on it, even when
            // removal reported failure.
            bool isOk = m_knSystem.GetClient().RemoveDesignMaps(m_numIdsForDelete, ref pObjs);
            if (false == isOk) {
                PWUtil.PWWrapper.ShowErrorMessage("ErrPostDeleteKDM");
            }
            m_numIdsForDelete = null;
            m_nMapsPreparedForDelete = 0;

            if (null != pObjs) {
                int i = 0;
                if (0 < pObjs.Length) {
                    do {
                        pObjs[i].BreakLink(null);
                        i++;
                    } while (i < pObjs.Length);
                }
            }
            return isOk;
        }

        public void SetConsitencyCheckForm(System.Windows.Forms.Form form) {
            m_consitencyCheckForm = form;
        }
        /// <summary>
        /// Counts every page on the left tab control, hidden ones included.
        /// </summary>
        public int GetOpenTabCount() {
            System.Windows.Forms.TabControl tabControl = this.tabControlLeftSide;
            if (null != tabControl && null != tabControl.TabPages) {
                return tabControlLeftSide.TabPages.Count;
            }
            return 0;
        }

        public bool CanDisplayInSearchResults() {
            return m_ownInitiatedSearchResults;
        }
        #endregion  // main methods

        #endregion   // methods
    }
}
