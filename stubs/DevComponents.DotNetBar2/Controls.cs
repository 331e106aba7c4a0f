// Stand-in for DevComponents DotNetBar: its controls as plain WinForms controls (panels, buttons,
// labels, text boxes, tabs, dock sites, bars) with the look settings the built code sets.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ColorEx
    {
        public Color Color { get; set; }
        public eColorSchemePart ColorSchemePart { get; set; }
        public int Alpha { get; set; }
    }

    /// <summary>Look of a panel item (PanelEx and its kin).</summary>
    public class ItemStyle
    {
        public StringAlignment Alignment { get; set; }
        public ColorEx BackColor1 { get; } = new ColorEx();
        public ColorEx BackColor2 { get; } = new ColorEx();
        public ColorEx BorderColor { get; } = new ColorEx();
        public ColorEx ForeColor { get; } = new ColorEx();
        public eBackgroundImagePosition BackgroundImagePosition { get; set; }
        public eBorderType Border { get; set; }
        public eBorderSide BorderSide { get; set; }
        public int BorderWidth { get; set; }
        public int GradientAngle { get; set; }
        public int MarginLeft { get; set; }
        public int CornerDiameter { get; set; }
        public eCornerType CornerType { get; set; }
        public Font Font { get; set; }
    }

    /// <summary>Look of an element (GroupPanel).</summary>
    public class ElementStyle
    {
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public int BackColorGradientAngle { get; set; }
        public eStyleBorderType BorderBottom { get; set; }
        public int BorderBottomWidth { get; set; }
        public eStyleBorderType BorderLeft { get; set; }
        public int BorderLeftWidth { get; set; }
        public eStyleBorderType BorderRight { get; set; }
        public int BorderRightWidth { get; set; }
        public eStyleBorderType BorderTop { get; set; }
        public int BorderTopWidth { get; set; }
        public eColorSchemePart BorderColorSchemePart { get; set; }
        public int CornerDiameter { get; set; }
        public eCornerType CornerType { get; set; }
        public eStyleTextAlignment TextAlignment { get; set; }
        public eColorSchemePart TextColorSchemePart { get; set; }
        public eStyleTextAlignment TextLineAlignment { get; set; }
        public string Class { get; set; }
        public Color BackColor { get; set; }
        public Color BackColor2 { get; set; }
        public Color BorderColor { get; set; }
        public Color TextColor { get; set; }
        public byte BackgroundImageAlpha { get; set; }
        public eCornerType CornerTypeTopLeft { get; set; }
        public eCornerType CornerTypeTopRight { get; set; }
    }

    /// <summary>Colors of a tab control.</summary>
    public class TabColorScheme
    {
        public Color TabBackground { get; set; }
        public Color TabBackground2 { get; set; }
        public Color TabItemBackground { get; set; }
        public Color TabItemBackground2 { get; set; }
        public Color TabItemBorder { get; set; }
        public Color TabItemBorderDark { get; set; }
        public Color TabItemHotBorder { get; set; }
        public Color TabItemHotBorderDark { get; set; }
        public Color TabItemHotBorderLight { get; set; }
        public Color TabItemHotText { get; set; }
        public Color TabItemSelectedBackground { get; set; }
        public Color TabItemSelectedBackground2 { get; set; }
        public Color TabItemSelectedBorder { get; set; }
        public Color TabPanelBackground { get; set; }
        public Color TabPanelBackground2 { get; set; }
        public Color TabPanelBorder { get; set; }
    }

    /// <summary>Colors of an explorer bar.</summary>
    public class ColorScheme
    {
        public ePredefinedColorScheme PredefinedColorScheme { get; set; }
    }

    /// <summary>
    /// Text is kept only in this property and never passed to Control.Text, so the panel draws no
    /// caption, whereas DotNetBar's PanelEx draws its Text on the panel.
    /// </summary>
    public class PanelEx : Panel
    {
        public ItemStyle Style { get; } = new ItemStyle();
        public Color CanvasColor { get; set; }
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public bool UseCustomStyle { get; set; }
        public override string Text { get; set; }
    }

    public class ButtonX : Button
    {
        public eButtonColor ColorTable { get; set; }
        public string Tooltip { get; set; }
    }

    public class LabelX : Label
    {
    }

    public class NavigationPanePanel : PanelEx
    {
        public BaseItem ParentItem { get; set; }
    }

    public class PanelDockContainer : PanelEx
    {
        public DockContainerItem DockContainerItem { get; set; }
    }

    public class TabControlPanel : PanelEx
    {
        public TabItem TabItem { get; set; }
    }

    public class TabStripTabChangedEventArgs : EventArgs
    {
        public TabStripTabChangedEventArgs(TabItem oldTab, TabItem newTab, eEventSource source)
        {
            OldTab = oldTab;
            NewTab = newTab;
            EventSource = source;
        }

        public TabItem OldTab { get; private set; }
        public TabItem NewTab { get; private set; }
        public eEventSource EventSource { get; private set; }
    }

    public enum eEventSource { Code, Mouse, Keyboard }

    public delegate void TabStripTabChangedEventHandler(object sender, TabStripTabChangedEventArgs e);

    public class TabsCollection : CollectionBase
    {
        readonly Action<TabItem> m_added;

        internal TabsCollection(Action<TabItem> added)
        {
            m_added = added;
        }

        public TabItem this[int index]
        {
            get { return (TabItem)List[index]; }
        }

        public int Add(TabItem tab)
        {
            int i = List.Add(tab);
            m_added?.Invoke(tab);
            return i;
        }

        public void AddRange(TabItem[] tabs)
        {
            foreach (TabItem tab in tabs) Add(tab);
        }

        public int IndexOf(TabItem tab)
        {
            return List.IndexOf(tab);
        }

        public bool Contains(TabItem tab)
        {
            return List.Contains(tab);
        }

        public void Remove(TabItem tab)
        {
            List.Remove(tab);
        }
    }

    /// <summary>Tabs over panels: the selected tab's attached control is the one shown.</summary>
    public class TabControl : Panel, ISupportInitialize
    {
        /// <summary>
        /// This stub draws no tab headers, so the user cannot pick a tab as in DotNetBar's
        /// TabControl; only code setting SelectedTab, SelectedTabIndex or SelectedIndex switches
        /// tabs, and SelectedTabChanged then always reports eEventSource.Code.
        /// </summary>
        TabItem m_selected;

        public TabControl()
        {
            Tabs = new TabsCollection(null);
        }

        public TabsCollection Tabs { get; private set; }
        public bool CanReorderTabs { get; set; }
        public eTabStripStyle Style { get; set; }
        public eTabStripAlignment TabAlignment { get; set; }
        public eTabLayoutType TabLayoutType { get; set; }
        public bool CloseButtonVisible { get; set; }
        public TabColorScheme ColorScheme { get; } = new TabColorScheme();
        public int SelectedTabIndex
        {
            get { return null == m_selected ? -1 : Tabs.IndexOf(m_selected); }
            set { SelectedTab = value >= 0 && value < Tabs.Count ? Tabs[value] : null; }
        }
        public int SelectedIndex
        {
            get { return SelectedTabIndex; }
            set { SelectedTabIndex = value; }
        }
        public Font SelectedTabFont { get; set; }

        public TabItem SelectedTab
        {
            get { return m_selected; }
            set
            {
                if (m_selected == value) return;
                TabItem old = m_selected;
                m_selected = value;
                foreach (TabItem tab in Tabs)
                {
                    tab.IsSelected = tab == value;
                    if (null != tab.AttachedControl) tab.AttachedControl.Visible = tab == value;
                }
                SelectedTabChanged?.Invoke(this, new TabStripTabChangedEventArgs(old, value, eEventSource.Code));
            }
        }

        public event TabStripTabChangedEventHandler SelectedTabChanged;

        /// <summary>
        /// Does nothing in this stub; DotNetBar's TabControl recomputes its tab layout here.
        /// </summary>
        public void RecalcLayout() { }

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class TabStrip : Panel
    {
        TabItem m_selected;

        public TabStrip()
        {
            Tabs = new TabsCollection(null);
        }

        public TabsCollection Tabs { get; private set; }
        public eTabStripStyle Style { get; set; }
        public eTabStripAlignment TabAlignment { get; set; }
        public eTabLayoutType TabLayoutType { get; set; }
        public bool CanReorderTabs { get; set; }
        public bool CloseButtonVisible { get; set; }
        public Font SelectedTabFont { get; set; }
        public bool AutoHideSystemBox { get; set; }
        public TabColorScheme ColorScheme { get; } = new TabColorScheme();
        public bool DisplaySelectedTextOnly { get; set; }
        public bool TabScrollAutoRepeat { get; set; }
        public int ScrollOffset { get; set; }

        public TabItem SelectedTab
        {
            get { return m_selected; }
            set
            {
                if (m_selected == value) return;
                TabItem old = m_selected;
                m_selected = value;
                foreach (TabItem tab in Tabs) tab.IsSelected = tab == value;
                SelectedTabChanged?.Invoke(this, new TabStripTabChangedEventArgs(old, value, eEventSource.Code));
            }
        }

        public int SelectedTabIndex
        {
            get { return null == m_selected ? -1 : Tabs.IndexOf(m_selected); }
            set { SelectedTab = value >= 0 && value < Tabs.Count ? Tabs[value] : null; }
        }

        public event TabStripTabChangedEventHandler SelectedTabChanged;
    }

    /// <summary>A bar of items (toolbar, docked window bar or context menu bar).</summary>
    public partial class Bar : Control, ISupportInitialize
    {
        public Bar() { Items = new SubItemsCollection(null); }
        public Bar(string text) : this() { Text = text; }

        public SubItemsCollection Items { get; private set; }
        public bool AutoSyncBarCaption { get; set; }
        public bool CloseSingleTab { get; set; }
        public eDockSide DockSide { get; set; }
        public eTabStripAlignment DockTabAlignment { get; set; }
        public bool EqualButtonSize { get; set; }
        public eGrabHandleStyle GrabHandleStyle { get; set; }
        public eLayoutType LayoutType { get; set; }
        public int SelectedDockTab { get; set; }
        public bool Stretch { get; set; }
        public eDotNetBarStyle Style { get; set; }

        /// <summary>
        /// Does nothing in this stub, unlike DotNetBar's Bar, which lays out its items again.
        /// </summary>
        public void RecalcLayout() { }

        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Bar that holds the context menus of other controls; it is not shown on its form.</summary>
    public class ContextMenuBar : Bar
    {
        readonly Hashtable m_menus = new Hashtable();

        public ContextMenuBar()
        {
            Visible = false;
        }

        protected override void SetVisibleCore(bool value)
        {
            base.SetVisibleCore(false);
        }

        /// <summary>
        /// Only records the menu per control; no right-click shows it in this stub, whereas
        /// DotNetBar's ContextMenuBar pops the menu up over that control.
        /// </summary>
        public void SetContextMenuEx(Control control, BaseItem menu)
        {
            m_menus[control] = menu;
        }
    }

    public class DocumentBaseContainer
    {
    }

    public class DocumentBarContainer : DocumentBaseContainer
    {
        public DocumentBarContainer() { }
        public DocumentBarContainer(Bar bar) { Bar = bar; }
        /// <summary>
        /// Width and height are ignored here, while DotNetBar uses them as the container's size in
        /// the document layout.
        /// </summary>
        public DocumentBarContainer(Bar bar, int width, int height)
        {
            Bar = bar;
        }
        public Bar Bar { get; set; }
    }

    public class DocumentDockContainer : DocumentBaseContainer
    {
        public DocumentDockContainer() { Documents = new ArrayList(); }
        public DocumentDockContainer(DocumentBaseContainer[] documents, eOrientation orientation) : this()
        {
            Documents.AddRange(documents);
            Orientation = orientation;
        }
        public ArrayList Documents { get; private set; }
        public eOrientation Orientation { get; set; }
    }

    /// <summary>An edge of a form where bars dock.</summary>
    public class DockSite : Control
    {
        public DocumentDockContainer DocumentDockContainer { get; set; }
    }

    public class NavigationPane : Panel
    {
        public NavigationPane()
        {
            Items = new SubItemsCollection(null);
            TitlePanel = new PanelEx();
        }

        public SubItemsCollection Items { get; private set; }
        public ImageList Images { get; set; }
        public int ItemPaddingBottom { get; set; }
        public int ItemPaddingTop { get; set; }
        public int NavigationBarHeight { get; set; }
        public PanelEx TitlePanel { get; private set; }
        public ButtonItem CheckedButton { get; set; }

        public event EventHandler<PanelChangingEventArgs> PanelChanging;
    }

    public class PanelChangingEventArgs : EventArgs
    {
        public PanelChangingEventArgs(NavigationPanePanel oldPanel, NavigationPanePanel newPanel)
        {
            OldPanel = oldPanel;
            NewPanel = newPanel;
        }

        public NavigationPanePanel OldPanel { get; private set; }
        public NavigationPanePanel NewPanel { get; private set; }
        public bool Cancel { get; set; }
    }

    public class ExplorerBar : Panel, ISupportInitialize
    {
        public ExplorerBar()
        {
            Groups = new SubItemsCollection(null);
        }

        public SubItemsCollection Groups { get; private set; }
        public eExplorerBarStockStyle StockStyle { get; set; }
        public int GroupImages { get; set; }
        public ImageList Images { get; set; }
        public Color BackColor2 { get; set; }
        public bool AnimationEnabled { get; set; }
        public ElementStyle BackStyle { get; } = new ElementStyle();
        public int GroupSpacing { get; set; }
        public bool AllowUserCustomize { get; set; }
        public int ContentMargin { get; set; }
        public ColorScheme ColorScheme { get; } = new ColorScheme();

        /// <summary>
        /// Does nothing in this stub; DotNetBar's ExplorerBar lays out its groups again.
        /// </summary>
        public void RecalcLayout() { }

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class ExpandableSplitter : Splitter
    {
        public Color BackColor2 { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public eColorSchemePart BackColorSchemePart { get; set; }
        public Color ExpandFillColor { get; set; }
        public eColorSchemePart ExpandFillColorSchemePart { get; set; }
        public Color ExpandLineColor { get; set; }
        public eColorSchemePart ExpandLineColorSchemePart { get; set; }
        public Color GripDarkColor { get; set; }
        public eColorSchemePart GripDarkColorSchemePart { get; set; }
        public Color GripLightColor { get; set; }
        public eColorSchemePart GripLightColorSchemePart { get; set; }
        public Color HotBackColor { get; set; }
        public Color HotBackColor2 { get; set; }
        public eColorSchemePart HotBackColor2SchemePart { get; set; }
        public eColorSchemePart HotBackColorSchemePart { get; set; }
        public Color HotExpandFillColor { get; set; }
        public eColorSchemePart HotExpandFillColorSchemePart { get; set; }
        public Color HotExpandLineColor { get; set; }
        public eColorSchemePart HotExpandLineColorSchemePart { get; set; }
        public Color HotGripDarkColor { get; set; }
        public eColorSchemePart HotGripDarkColorSchemePart { get; set; }
        public Color HotGripLightColor { get; set; }
        public eColorSchemePart HotGripLightColorSchemePart { get; set; }
        public bool Expanded { get; set; }
    }

    /// <summary>Keeps the bars and dock sites of a form.</summary>
    public class DotNetBarManager : Component
    {
        public DotNetBarManager() { }
        public DotNetBarManager(IContainer container) { container?.Add(this); }

        public ArrayList AutoDispatchShortcuts { get; } = new ArrayList();
        public DockSite BottomDockSite { get; set; }
        public DockSite LeftDockSite { get; set; }
        public DockSite RightDockSite { get; set; }
        public DockSite TopDockSite { get; set; }
        public DockSite ToolbarBottomDockSite { get; set; }
        public DockSite ToolbarLeftDockSite { get; set; }
        public DockSite ToolbarRightDockSite { get; set; }
        public DockSite ToolbarTopDockSite { get; set; }
        public string DefinitionName { get; set; }
        public ImageList Images { get; set; }
        public string LicenseKey { get; set; }
        public Form ParentForm { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public ArrayList Bars { get; } = new ArrayList();

        readonly Hashtable m_contextMenus = new Hashtable();

        /// <summary>Names the context menu (an item of the manager's bars) that the control shows; "" for none.</summary>
        public void SetContextMenuEx(Control control, string menuName)
        {
            // Only stores the name; in DotNetBar the manager shows the named menu when the control
            // is right-clicked, which nothing here does.
            m_contextMenus[control] = menuName;
        }

        /// <summary>Raised for a click on an item of the manager's bars (the stand-in's items do not route clicks here).</summary>
        public event EventHandler ItemClick;
    }
}

namespace DevComponents.DotNetBar.Controls
{
    public class TextBoxX : TextBox
    {
        public DevComponents.DotNetBar.ElementStyle Border { get; } = new DevComponents.DotNetBar.ElementStyle();
    }

    public class GroupPanel : Panel
    {
        public DevComponents.DotNetBar.ElementStyle Style { get; } = new DevComponents.DotNetBar.ElementStyle();
        public Color CanvasColor { get; set; }
        public DevComponents.DotNetBar.eDotNetBarStyle ColorSchemeStyle { get; set; }
        /// <summary>
        /// Like PanelEx here, the text is kept only in this property and not drawn, unlike
        /// DotNetBar's GroupPanel, which shows it as its title.
        /// </summary>
        public override string Text { get; set; }
    }

    public class ProgressBarX : ProgressBar
    {
        public DevComponents.DotNetBar.eProgressItemType ProgressType { get; set; }
        public override string Text { get; set; }
    }
}

namespace DevComponents.Editors
{
    /// <summary>An entry of a DotNetBar combo box.</summary>
    public class ComboItem
    {
        public ComboItem() { }
        public ComboItem(string text) { Text = text; }
        public string Text { get; set; }
        public object Tag { get; set; }
        public Image Image { get; set; }
        public override string ToString() { return Text; }
    }
}
