// Stand-in for DevComponents DotNetBar: the items (buttons, labels, containers) shown on bars, menus
// and explorer bars. They keep their settings and raise Click; they draw nothing of their own.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SubItemsCollection : CollectionBase
    {
        readonly BaseItem m_parent;

        public SubItemsCollection(BaseItem parent)
        {
            m_parent = parent;
        }

        public BaseItem this[int index]
        {
            get { return (BaseItem)List[index]; }
        }

        public BaseItem this[string name]
        {
            get
            {
                foreach (BaseItem item in List)
                    if (item.Name == name) return item;
                return null;
            }
        }

        public int Add(BaseItem item)
        {
            item.Parent = m_parent;
            return List.Add(item);
        }

        public void AddRange(BaseItem[] items)
        {
            foreach (BaseItem item in items) Add(item);
        }

        public void Remove(BaseItem item)
        {
            List.Remove(item);
        }

        public bool Contains(BaseItem item)
        {
            return List.Contains(item);
        }

        public int IndexOf(BaseItem item)
        {
            return List.IndexOf(item);
        }

        public void Insert(int index, BaseItem item)
        {
            item.Parent = m_parent;
            List.Insert(index, item);
        }
    }

    [ToolboxItem(false)]
    public class BaseItem : Component
    {
        string m_text = "";

        public BaseItem()
        {
            SubItems = new SubItemsCollection(this);
            Visible = true;
            Enabled = true;
        }

        public BaseItem(string name) : this()
        {
            Name = name;
        }

        public BaseItem(string name, string text) : this(name)
        {
            Text = text;
        }

        public string Name { get; set; }
        public string GlobalName { get; set; }
        public virtual string Text
        {
            get { return m_text; }
            set { m_text = value; }
        }
        public bool Visible { get; set; }
        public bool Enabled { get; set; }
        public bool BeginGroup { get; set; }
        public string Tooltip { get; set; }
        public object Tag { get; set; }
        public BaseItem Parent { get; internal set; }
        public SubItemsCollection SubItems { get; private set; }
        public string Category { get; set; }
        public bool Expanded { get; set; }

        public event EventHandler Click;

        /// <summary>Does what a click on the item does: raises Click.</summary>
        internal void RaiseClick()
        {
            OnClick();
        }

        protected virtual void OnClick()
        {
            Click?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Does nothing in this stub; in DotNetBar it repaints the item.
        /// </summary>
        public virtual void Refresh()
        {
        }
    }

    public class ButtonItem : BaseItem
    {
        public ButtonItem() { }
        public ButtonItem(string name) : base(name) { }
        public ButtonItem(string name, string text) : base(name, text) { }

        public bool AutoExpandOnClick { get; set; }
        public eButtonStyle ButtonStyle { get; set; }
        public bool Checked { get; set; }
        public Image DisabledImage { get; set; }
        public bool FontBold { get; set; }
        public bool FontItalic { get; set; }
        public bool FontUnderline { get; set; }
        public Image Image { get; set; }
        public Size ImageFixedSize { get; set; }
        public int ImageIndex { get; set; }
        public int ImagePaddingHorizontal { get; set; }
        public string OptionGroup { get; set; }
        public int PopupWidth { get; set; }
        public Color ForeColor { get; set; }
        public Color HotForeColor { get; set; }
        public Image ImageSmall { get; set; }

        ContextMenuStrip m_popup;

        /// <summary>Shows the sub items as a menu at the screen point; choosing one raises its Click.</summary>
        public void PopupMenu(Point screenPoint)
        {
            ClosePopup();
            m_popup = new ContextMenuStrip();
            foreach (BaseItem item in SubItems)
            {
                if (!item.Visible) continue;
                if (item.BeginGroup && m_popup.Items.Count > 0) m_popup.Items.Add(new ToolStripSeparator());
                BaseItem target = item;
                ToolStripMenuItem menuItem = new ToolStripMenuItem(item.Text);
                menuItem.Enabled = item.Enabled;
                menuItem.Click += (sender, e) => target.RaiseClick();
                m_popup.Items.Add(menuItem);
            }
            m_popup.Show(screenPoint);
        }

        public void ClosePopup()
        {
            if (m_popup == null) return;
            m_popup.Close();
            m_popup.Dispose();
            m_popup = null;
        }
    }

    public class ShortcutsCollection : CollectionBase
    {
        public int Add(eShortcut shortcut)
        {
            return List.Add(shortcut);
        }
    }

    public class LabelItem : BaseItem
    {
        public LabelItem() { }
        public LabelItem(string name, string text) : base(name, text) { }
        public eBorderType BorderType { get; set; }
        public eBorderSide BorderSide { get; set; }
        public bool DividerStyle { get; set; }
        public Color SingleLineColor { get; set; }
    }

    public class ItemContainer : BaseItem
    {
        public eHorizontalItemsAlignment HorizontalItemAlignment { get; set; }
        public int MinimumSize { get; set; }
    }

    public class ControlContainerItem : BaseItem
    {
        public ControlContainerItem() { }
        public ControlContainerItem(string name) : base(name) { }
        public Control Control { get; set; }
        public bool AllowItemResize { get; set; }
        public eMenuVisibility MenuVisibility { get; set; }
    }

    public class ComboBoxItem : BaseItem
    {
        readonly ComboBox m_comboBox = new ComboBox();

        public ComboBoxItem() { }
        public ComboBoxItem(string name) : base(name) { }

        public ComboBox.ObjectCollection Items
        {
            get { return m_comboBox.Items; }
        }
        public int SelectedIndex
        {
            get { return m_comboBox.SelectedIndex; }
            set { m_comboBox.SelectedIndex = value; }
        }
        public object SelectedItem
        {
            get { return m_comboBox.SelectedItem; }
            set { m_comboBox.SelectedItem = value; }
        }
        public ComboBoxStyle DropDownStyle
        {
            get { return m_comboBox.DropDownStyle; }
            set { m_comboBox.DropDownStyle = value; }
        }
        public int ItemHeight { get; set; }
        public int DropDownHeight { get; set; }
        public string Caption { get; set; }

        public event EventHandler SelectedIndexChanged
        {
            add { m_comboBox.SelectedIndexChanged += value; }
            remove { m_comboBox.SelectedIndexChanged -= value; }
        }
    }

    public class ExplorerBarGroupItem : BaseItem
    {
        bool m_expanded;

        public ElementStyle BackStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleHotStyle { get; } = new ElementStyle();
        public Cursor Cursor { get; set; }
        public Color ExpandForeColor { get; set; }
        public Color ExpandHotForeColor { get; set; }
        public Color ExpandBorderColor { get; set; }
        public Color ExpandHotBorderColor { get; set; }
        public bool CanCustomize { get; set; }
        public int SubItemsMargin { get; set; }
        public Size Size { get; set; }

        /// <summary>Whether the group shows its items; a change raises ExpandChange.</summary>
        public new bool Expanded
        {
            get { return m_expanded; }
            set
            {
                if (m_expanded == value) return;
                m_expanded = value;
                ExpandChange?.Invoke(this, EventArgs.Empty);
            }
        }

        public event EventHandler ExpandChange;

        /// <summary>
        /// Does nothing in this stub; DotNetBar's group recomputes its size from its items here.
        /// </summary>
        public void RecalcSize() { }

        public ExplorerBarGroupItem() { }
        public ExplorerBarGroupItem(string name, string text) : base(name, text) { }
        public eExplorerBarStockStyle StockStyle { get; set; }
    }

    public class TabItem : BaseItem
    {
        public TabItem() { }
        public TabItem(IContainer container) { container?.Add(this); }
        public Control AttachedControl { get; set; }
        public Rectangle DisplayRectangle { get; set; }
        public bool IsSelected { get; internal set; }
        public Color BackColor { get; set; }
    }

    public class DockContainerItem : BaseItem
    {
        public DockContainerItem() { }
        public DockContainerItem(string name, string text) : base(name, text) { }
        public Control Control { get; set; }
        public Image Image { get; set; }
    }
}
