// Stand-in for Lassalle AddFlow: the diagram control itself (see AddFlow.cs for its items).
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Lassalle.Flow
{
    public class AddFlow : UserControl
    {
        Zoom m_zoom = new Zoom();
        int m_updating;
        bool m_selChanged;

        public AddFlow()
        {
            Nodes = new NodesCollection(this);
            AutoScroll = true;
            DoubleBuffered = true;
        }

        public NodesCollection Nodes { get; private set; }
        public ItemsCollection Items { get; } = new ItemsCollection();
        public SelectedItemsCollection SelectedItems { get; } = new SelectedItemsCollection();
        public ImagesCollection Images { get; set; } = new ImagesCollection();
        public Grid Grid { get; } = new Grid();
        public Node DefNodeProp { get; } = new Node();
        public Link DefLinkProp { get; } = new Link();
        public bool AntiAliasing { get; set; }
        public bool CanChangeDst { get; set; } = true;
        public bool CanChangeOrg { get; set; } = true;
        public bool CanDragScroll { get; set; } = true;
        public bool CanDrawLink { get; set; } = true;
        public bool CanDrawNode { get; set; } = true;
        public bool CanLabelEdit { get; set; } = true;
        public bool CanMoveNode { get; set; } = true;
        public bool CanMultiLink { get; set; } = true;
        public bool CanReflexLink { get; set; } = true;
        public bool CanSizeNode { get; set; } = true;
        public bool CanStretchLink { get; set; } = true;
        public bool CanUndoRedo { get; set; }
        public bool SkipUndo { get; set; }
        public bool DisplayHandles { get; set; } = true;
        public bool OwnerDraw { get; set; }
        public CursorSetting CursorSetting { get; set; }
        public CycleMode CycleMode { get; set; }
        public LinkCreationMode LinkCreationMode { get; set; }
        public MouseAction MouseAction { get; set; }
        public ScrollbarsDisplayMode ScrollbarsDisplayMode { get; set; }
        public HandleSize SelectionHandleSize { get; set; }

        /// <summary>The item under the mouse pointer, or Nothing.</summary>
        public Item PointedItem { get; private set; }

        /// <summary>The first selected item, or Nothing.</summary>
        public Item SelectedItem
        {
            get { return SelectedItems.Count > 0 ? SelectedItems[0] : null; }
        }

        public Zoom Zoom
        {
            get { return m_zoom; }
            set
            {
                m_zoom = value ?? new Zoom();
                UpdateScrollSize();
                Invalidate();
            }
        }

        /// <summary>The scrolled offset in device pixels (positive).</summary>
        public Point ScrollPosition
        {
            get { return new Point(-AutoScrollPosition.X, -AutoScrollPosition.Y); }
            set { AutoScrollPosition = value; }
        }

        /// <summary>True when the selection changed since the flag was last cleared.</summary>
        public bool IsSelChanged
        {
            get { return m_selChanged; }
        }

        public void SetSelChangedFlag(bool value)
        {
            m_selChanged = value;
        }

        public event EventHandler<AfterEditEventArgs> AfterEdit;
        public event EventHandler AfterMove;
        public event EventHandler AfterResize;
        public event EventHandler AfterSelect;
        public event EventHandler<BeforeEditEventArgs> BeforeEdit;
        public event KeyEventHandler CommandKeyDown;
        public event EventHandler<LinkOwnerDrawEventArgs> LinkOwnerDraw;
        public event EventHandler<NodeOwnerDrawEventArgs> NodeOwnerDraw;
        public event EventHandler<SelectionChangeArgs> SelectionChange;

        public void BeginUpdate()
        {
            m_updating++;
        }

        public void EndUpdate()
        {
            if (m_updating > 0) m_updating--;
            if (m_updating == 0)
            {
                UpdateScrollSize();
                Invalidate();
            }
        }

        internal void AddItem(Item item)
        {
            if (item.AddFlow == this) return;
            item.AddFlow = this;
            Items.AddItem(item);
            if (item is Node) Nodes.AddItem(item);
            UpdateScrollSize();
            Invalidate();
        }

        internal void RemoveItem(Item item)
        {
            Items.RemoveItem(item);
            Nodes.RemoveItem(item);
            SelectedItems.RemoveItem(item);
            if (PointedItem == item) PointedItem = null;
            item.AddFlow = null;
            Invalidate();
        }

        internal void OnSelectionChanged()
        {
            m_selChanged = true;
            SelectionChange?.Invoke(this, new SelectionChangeArgs(SelectedItem));
        }

        internal void EditNode(Node node)
        {
            BeforeEditEventArgs before = new BeforeEditEventArgs(node);
            BeforeEdit?.Invoke(this, before);
            if (before.Cancel.Cancel) return;
            AfterEditEventArgs after = new AfterEditEventArgs(node, node.Text);
            AfterEdit?.Invoke(this, after);
            if (!after.Cancel.Cancel) node.Text = after.Text;
        }

        /// <summary>Removes the selected items.</summary>
        public void DeleteSel()
        {
            foreach (Item item in new ArrayList(SelectedItems)) item.Remove();
        }

        /// <summary>Device (client) point to diagram coordinates.</summary>
        public PointF PointFToAddFlow(PointF devicePoint)
        {
            return new PointF((devicePoint.X - AutoScrollPosition.X) / m_zoom.X, (devicePoint.Y - AutoScrollPosition.Y) / m_zoom.Y);
        }

        /// <summary>Diagram point to device (client) coordinates.</summary>
        public PointF PointFToDevice(PointF point)
        {
            return new PointF(point.X * m_zoom.X + AutoScrollPosition.X, point.Y * m_zoom.Y + AutoScrollPosition.Y);
        }

        /// <summary>The visible part of the diagram, in diagram coordinates.</summary>
        public RectangleF GetClientRectangleFInWorldCoordinates()
        {
            PointF topLeft = PointFToAddFlow(PointF.Empty);
            return new RectangleF(topLeft, new SizeF(ClientSize.Width / m_zoom.X, ClientSize.Height / m_zoom.Y));
        }

        /// <summary>The topmost node under the device point, else a link passing near it, else Nothing.</summary>
        public Item GetItemAt(Point devicePoint)
        {
            PointF p = PointFToAddFlow(devicePoint);
            for (int i = Items.Count - 1; i >= 0; i--)
            {
                Node node = Items[i] as Node;
                if (node != null && !node.Hidden && node.Bounds.Contains(p)) return node;
            }
            foreach (Item item in Items)
            {
                Link link = item as Link;
                if (link == null || link.Hidden || link.Org == null || link.Dst == null) continue;
                // In this stub a link is hit only within 3 device pixels of the straight segment
                // between its two nodes' centres, whatever its line style or points, and DrawItems
                // draws it as that same straight line. AddFlow instead tests and draws along each
                // link's own line.
                if (DistanceToSegment(p, Center(link.Org), Center(link.Dst)) <= 3 / m_zoom.X) return link;
            }
            return null;
        }

        /// <summary>Zooms with the given diagram point kept at the same place on screen.</summary>
        public void ZoomPoint(PointF point, Zoom zoom)
        {
            PointF before = PointFToDevice(point);
            Zoom = zoom;
            PointF after = PointFToDevice(point);
            ScrollPosition = new Point((int)(ScrollPosition.X + after.X - before.X), (int)(ScrollPosition.Y + after.Y - before.Y));
        }

        /// <summary>Draws the outline of the nodes and links at the zoom, as a bird's-eye view does.</summary>
        public void DrawContour(Graphics graphics, Zoom zoom)
        {
            DrawItems(graphics, zoom, false);
        }

        /// <summary>The diagram as a metafile.</summary>
        public Metafile ExportMetafile(bool selectionOnly, bool drawNodes, bool drawLinks, bool drawGrid, bool drawBackground)
        {
            RectangleF bounds = RectangleF.Empty;
            foreach (Item item in Items)
                if (!selectionOnly || item.Selected) bounds = bounds.IsEmpty ? item.Bounds : RectangleF.Union(bounds, item.Bounds);
            if (bounds.IsEmpty) bounds = new RectangleF(0, 0, 1, 1);
            using (Bitmap reference = new Bitmap(1, 1))
            using (Graphics refGraphics = Graphics.FromImage(reference))
            {
                IntPtr hdc = refGraphics.GetHdc();
                Metafile meta = new Metafile(hdc, new RectangleF(0, 0, bounds.Right + 1, bounds.Bottom + 1), MetafileFrameUnit.Pixel);
                refGraphics.ReleaseHdc(hdc);
                using (Graphics g = Graphics.FromImage(meta))
                {
                    if (drawBackground) g.Clear(BackColor);
                    DrawItems(g, new Zoom(), true, selectionOnly, drawNodes, drawLinks);
                }
                return meta;
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            PointedItem = GetItemAt(e.Location);
            base.OnMouseMove(e);
        }

        /// <summary>
        /// In this stub a press only clears the selection (unless Ctrl is held) and selects the
        /// item under the pointer. Nothing is dragged, moved, resized or drawn, so CanMoveNode,
        /// CanSizeNode, CanDrawLink and the like have no effect here. In AddFlow the mouse moves
        /// and sizes nodes and draws links.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            Item item = GetItemAt(e.Location);
            if ((ModifierKeys & Keys.Control) == 0) SelectedItems.Clear();
            if (item != null && item.Selectable) item.Selected = true;
            base.OnMouseDown(e);
            AfterSelect?.Invoke(this, EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y);
            DrawItems(e.Graphics, m_zoom, true);
        }

        void DrawItems(Graphics g, Zoom zoom, bool full, bool selectionOnly = false, bool drawNodes = true, bool drawLinks = true)
        {
            GraphicsState state = g.Save();
            g.ScaleTransform(zoom.X, zoom.Y);
            foreach (Item item in Items)
            {
                if (item.Hidden || (selectionOnly && !item.Selected)) continue;
                Link link = item as Link;
                if (link == null || !drawLinks || link.Org == null || link.Dst == null) continue;
                if (full && OwnerDraw && LinkOwnerDraw != null)
                {
                    LinkOwnerDraw(this, new LinkOwnerDrawEventArgs(g, link));
                    continue;
                }
                using (Pen pen = new Pen(link.DrawColor, link.DrawWidth))
                    g.DrawLine(pen, Center(link.Org), Center(link.Dst));
            }
            foreach (Item item in Items)
            {
                Node node = item as Node;
                if (node == null || !drawNodes || node.Hidden || (selectionOnly && !node.Selected)) continue;
                NodeOwnerDrawEventArgs args = new NodeOwnerDrawEventArgs(g, node);
                if (full && OwnerDraw) NodeOwnerDraw?.Invoke(this, args);
                RectangleF r = node.Bounds;
                // Every node is drawn as a rectangle in this stub, and a selected one gets only an
                // outline in the highlight colour, with no handles. AddFlow draws each node's own
                // shape and, with DisplayHandles on, its selection handles.
                if ((args.Flags & NodeDrawFlags.Shape) != 0)
                {
                    if (full)
                        using (Brush fill = new SolidBrush(node.FillColor)) g.FillRectangle(fill, r);
                    using (Pen pen = new Pen(node.Selected ? SystemColors.Highlight : node.DrawColor, node.DrawWidth))
                        g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height);
                }
                if (full && (args.Flags & NodeDrawFlags.Image) != 0 && node.ImageIndex >= 0 && node.ImageIndex < Images.Count && Images[node.ImageIndex].Image != null)
                    g.DrawImage(Images[node.ImageIndex].Image, r.X + 2, r.Y + 2);
                if (full && (args.Flags & NodeDrawFlags.Text) != 0 && !string.IsNullOrEmpty(node.Text))
                    using (Brush text = new SolidBrush(node.TextColor))
                        g.DrawString(node.Text, node.Font ?? Font, text, r);
            }
            g.Restore(state);
        }

        void UpdateScrollSize()
        {
            if (m_updating > 0) return;
            float right = 0, bottom = 0;
            foreach (Item item in Items)
            {
                RectangleF b = item.Bounds;
                right = Math.Max(right, b.Right);
                bottom = Math.Max(bottom, b.Bottom);
            }
            AutoScrollMinSize = new Size((int)(right * m_zoom.X) + 1, (int)(bottom * m_zoom.Y) + 1);
        }

        static PointF Center(Node node)
        {
            return new PointF(node.Location.X + node.Size.Width / 2, node.Location.Y + node.Size.Height / 2);
        }

        static float DistanceToSegment(PointF p, PointF a, PointF b)
        {
            float dx = b.X - a.X, dy = b.Y - a.Y;
            float len = dx * dx + dy * dy;
            float t = len == 0 ? 0 : Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len));
            float x = a.X + t * dx - p.X, y = a.Y + t * dy - p.Y;
            return (float)Math.Sqrt(x * x + y * y);
        }
    }
}
