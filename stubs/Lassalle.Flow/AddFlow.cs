// Stand-in for Lassalle AddFlow (third-party diagram control): a control holding nodes and links
// with their geometry, look settings and selection, raising the control's events. It draws nodes
// as boxes with their text and links as lines; it is not the product's renderer.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Lassalle.Flow
{
    public enum ArrowStyle { None, ARROW, DoubleTriangle, ARROW_WITH_DOT, ARROW_NONE = None }
    public enum BackMode { Transparent, Opaque, Registration }
    public enum CursorSetting { AutoCursor, Never }
    public enum CycleMode { NoCycle, FromLast, FromFirst }
    public enum GridStyle { Lines, Dots }
    public enum HandleSize { Small, Medium, Large }
    public enum ImagePosition { Center, CenterBottom, CenterMiddle, Left, LeftMiddle, TopCenter }
    public enum LineStyle
    {
        Lines, Polyline, Bezier, Spline, HV, HVH, HVHV, HVHVH, HVHVHV, HVHVHVH, VH, VHV, VHVH, VHVHV, VHVHVH, VHVHVHV
    }
    public enum LinkCreationMode { Free, AllNodeArea }
    public enum MouseAction { Selection, DoNothing, ZoomWindow }
    public enum ScrollbarsDisplayMode { Display, Hide }
    public enum AutoSize { None, ImageToNode, NodeToImage, NodeToText }
    public enum ShadowStyle { None, Simple, RightBottom }
    public enum ShapeStyle { Rectangle, RoundRectangle, Chevron, Report, Rounded, Symbol, Symbol4 }
    public enum Alignment { CenterMIDDLE, CenterTOP, LeftJustifyMIDDLE, LeftLow, TopCenter, TopLeft, TopRight }
    [Flags]
    public enum NodeDrawFlags { None = 0, Shape = 1, Text = 2, Image = 4, All = 7 }

    public class Zoom
    {
        public Zoom() : this(1, 1) { }
        public Zoom(float x, float y)
        {
            X = x;
            Y = y;
        }
        public float X { get; set; }
        public float Y { get; set; }
    }

    public class Shape
    {
        public ShapeStyle Style { get; set; }
        public Orientation Orientation { get; set; }
    }

    public class Line
    {
        public LineStyle Style { get; set; }
        public bool RoundedCorner { get; set; }
    }

    public class Arrow
    {
        public ArrowStyle Style { get; set; }
    }

    public class Shadow
    {
        public ShadowStyle Style { get; set; }
        public Color Color { get; set; }
        public Size Size { get; set; }
    }

    public class Grid
    {
        public bool Draw { get; set; }
        public GridStyle Style { get; set; }
        public Size Size { get; set; } = new Size(16, 16);
        public Color Color { get; set; } = Color.LightGray;
    }

    public class FlowImage
    {
        public FlowImage(Image image)
        {
            Image = image;
        }
        public Image Image { get; set; }
    }

    public class ImagesCollection : CollectionBase
    {
        public FlowImage this[int index]
        {
            get { return (FlowImage)List[index]; }
            set { List[index] = value; }
        }

        public int Add(Image image)
        {
            return List.Add(new FlowImage(image));
        }

        public int Add(FlowImage image)
        {
            return List.Add(image);
        }

    }

    public class PointsCollection : CollectionBase
    {
        public PointF this[int index]
        {
            get { return (PointF)List[index]; }
            set { List[index] = value; }
        }

        public int Add(PointF point)
        {
            return List.Add(point);
        }

    }

    /// <summary>The items of a diagram, or of one node's links; adding and removing keeps the diagram in step.</summary>
    public class ItemsCollection : CollectionBase
    {
        public Item this[int index]
        {
            get { return (Item)List[index]; }
        }


        public bool Contains(Item item)
        {
            return List.Contains(item);
        }

        public int IndexOf(Item item)
        {
            return List.IndexOf(item);
        }

        internal void AddItem(Item item)
        {
            if (!List.Contains(item)) List.Add(item);
        }

        internal void RemoveItem(Item item)
        {
            List.Remove(item);
        }
    }

    public class NodesCollection : ItemsCollection
    {
        readonly AddFlow m_owner;

        internal NodesCollection(AddFlow owner)
        {
            m_owner = owner;
        }

        public new Node this[int index]
        {
            get { return (Node)List[index]; }
        }


        public Node Add(Node node)
        {
            m_owner.AddItem(node);
            return node;
        }

        public Node Add(float x, float y, float width, float height)
        {
            return Add(new Node(x, y, width, height));
        }

        public void Remove(Node node)
        {
            node.Remove();
        }
    }

    public class LinksCollection : ItemsCollection
    {
        readonly Node m_node;
        readonly bool m_outgoing;

        internal LinksCollection(Node node, bool outgoing)
        {
            m_node = node;
            m_outgoing = outgoing;
        }

        internal LinksCollection()
        {
        }

        public new Link this[int index]
        {
            get { return (Link)List[index]; }
        }


        /// <summary>Links this node (the origin) to the destination; the link joins the origin's diagram.</summary>
        public Link Add(Link link, Node dst)
        {
            link.Org = m_node;
            link.Dst = dst;
            m_node.OutLinks.AddItem(link);
            dst.InLinks.AddItem(link);
            if (m_node.AddFlow != null) m_node.AddFlow.AddItem(link);
            return link;
        }

        public void Remove(Link link)
        {
            link.Remove();
        }
    }

    public class SelectedItemsCollection : ItemsCollection
    {
        public void Clear()
        {
            foreach (Item item in new ArrayList(InnerList)) item.Selected = false;
        }
    }

    public class Item
    {
        bool m_selected;

        public AddFlow AddFlow { get; internal set; }
        public Color DrawColor { get; set; } = Color.Black;
        public int DrawWidth { get; set; } = 1;
        public Color TextColor { get; set; } = Color.Black;
        public Font Font { get; set; }
        public string Text { get; set; } = "";
        public object Tag { get; set; }
        public bool Hidden { get; set; }
        public bool Selectable { get; set; } = true;
        public string Tooltip { get; set; }
        public int ZOrder { get; set; }
        public DashStyle DashStyle { get; set; }

        public bool Selected
        {
            get { return m_selected; }
            set
            {
                if (m_selected == value) return;
                m_selected = value;
                if (AddFlow == null) return;
                if (value) AddFlow.SelectedItems.AddItem(this);
                else AddFlow.SelectedItems.RemoveItem(this);
                AddFlow.OnSelectionChanged();
            }
        }

        /// <summary>True while the item lies (partly) in the visible part of its diagram.</summary>
        public bool IsInView
        {
            get { return AddFlow != null && AddFlow.GetClientRectangleFInWorldCoordinates().IntersectsWith(Bounds); }
        }

        internal virtual RectangleF Bounds
        {
            get { return RectangleF.Empty; }
        }

        /// <summary>Scrolls the diagram so the item shows.</summary>
        public void BringIntoView()
        {
            if (AddFlow == null || IsInView) return;
            RectangleF bounds = Bounds;
            AddFlow.AutoScrollPosition = new Point((int)(bounds.X * AddFlow.Zoom.X), (int)(bounds.Y * AddFlow.Zoom.Y));
        }

        public void Refresh()
        {
            AddFlow?.Invalidate();
        }

        public virtual void Remove()
        {
            if (AddFlow == null) return;
            Selected = false;
            AddFlow.RemoveItem(this);
        }
    }

    public class Node : Item
    {
        public Node()
        {
            InLinks = new LinksCollection(this, false);
            OutLinks = new LinksCollection(this, true);
        }

        public Node(float x, float y, float width, float height) : this()
        {
            Location = new PointF(x, y);
            Size = new SizeF(width, height);
        }

        public virtual PointF Location { get; set; }
        public SizeF Size { get; set; } = new SizeF(60, 40);
        public Color FillColor { get; set; } = Color.White;
        public Shape Shape { get; } = new Shape();
        public Shadow Shadow { get; set; } = new Shadow();
        public int ImageIndex { get; set; } = -1;
        public ImagePosition ImagePosition { get; set; }
        public Alignment Alignment { get; set; }
        public BackMode BackMode { get; set; }
        public bool XMoveable { get; set; } = true;
        public bool YMoveable { get; set; } = true;
        public bool XSizeable { get; set; } = true;
        public bool YSizeable { get; set; } = true;
        public AutoSize AutoSize { get; set; }
        public bool Gradient { get; set; }
        public Color GradientColor { get; set; }
        public LinearGradientMode GradientMode { get; set; }
        public StringTrimming Trimming { get; set; }
        public Size TextMargin { get; set; }
        public bool OwnerDraw { get; set; }
        public LinksCollection InLinks { get; private set; }
        public LinksCollection OutLinks { get; private set; }

        /// <summary>All links of the node, outgoing first.</summary>
        public ItemsCollection Links
        {
            get
            {
                ItemsCollection all = new ItemsCollection();
                foreach (Link link in OutLinks) all.AddItem(link);
                foreach (Link link in InLinks) all.AddItem(link);
                return all;
            }
        }

        internal override RectangleF Bounds
        {
            get { return new RectangleF(Location, Size); }
        }

        /// <summary>The node at the other end of the link.</summary>
        public Node GetLinkedNode(Link link)
        {
            return link.Org == this ? link.Dst : link.Org;
        }

        /// <summary>Starts editing the node's text in place (raises BeforeEdit, then AfterEdit with the text kept).</summary>
        public void BeginEdit()
        {
            AddFlow?.EditNode(this);
        }

        public override void Remove()
        {
            foreach (Link link in new ArrayList(OutLinks)) link.Remove();
            foreach (Link link in new ArrayList(InLinks)) link.Remove();
            base.Remove();
        }
    }

    public class Link : Item
    {
        public Node Org { get; set; }
        public Node Dst { get; set; }
        public Arrow ArrowDst { get; } = new Arrow { Style = ArrowStyle.ARROW };
        public Arrow ArrowOrg { get; } = new Arrow();
        public Line Line { get; } = new Line();
        public bool OrientedText { get; set; }
        public bool Rigid { get; set; }
        public bool Stretchable { get; set; } = true;
        public PointsCollection Points { get; } = new PointsCollection();

        internal override RectangleF Bounds
        {
            get
            {
                if (Org == null || Dst == null) return RectangleF.Empty;
                return RectangleF.Union(new RectangleF(Org.Location, Org.Size), new RectangleF(Dst.Location, Dst.Size));
            }
        }

        /// <summary>Swaps origin and destination.</summary>
        public void Reverse()
        {
            Node org = Org, dst = Dst;
            if (org == null || dst == null) return;
            org.OutLinks.RemoveItem(this);
            dst.InLinks.RemoveItem(this);
            Org = dst;
            Dst = org;
            dst.OutLinks.AddItem(this);
            org.InLinks.AddItem(this);
            ArrayList points = new ArrayList(Points);
            points.Reverse();
            Points.Clear();
            foreach (PointF p in points) Points.Add(p);
        }

        public override void Remove()
        {
            Org?.OutLinks.RemoveItem(this);
            Dst?.InLinks.RemoveItem(this);
            base.Remove();
        }
    }

    public class AfterEditEventArgs : EventArgs
    {
        public AfterEditEventArgs(Node node, string text)
        {
            Node = node;
            Text = text;
        }
        public Node Node { get; private set; }
        public string Text { get; set; }
        public System.ComponentModel.CancelEventArgs Cancel { get; } = new System.ComponentModel.CancelEventArgs();
    }

    public class BeforeEditEventArgs : EventArgs
    {
        public BeforeEditEventArgs(Node node)
        {
            Node = node;
        }
        public Node Node { get; private set; }
        public System.ComponentModel.CancelEventArgs Cancel { get; } = new System.ComponentModel.CancelEventArgs();
    }

    public class SelectionChangeArgs : EventArgs
    {
        public SelectionChangeArgs(Item item)
        {
            Item = item;
        }
        public Item Item { get; private set; }
    }

    public class NodeOwnerDrawEventArgs : EventArgs
    {
        public NodeOwnerDrawEventArgs(Graphics graphics, Node node)
        {
            Graphics = graphics;
            Node = node;
        }
        public Graphics Graphics { get; private set; }
        public Node Node { get; private set; }
        /// <summary>What the control still draws itself after the handler.</summary>
        public NodeDrawFlags Flags { get; set; } = NodeDrawFlags.All;
    }

    public class LinkOwnerDrawEventArgs : EventArgs
    {
        public LinkOwnerDrawEventArgs(Graphics graphics, Link link)
        {
            Graphics = graphics;
            Link = link;
        }
        public Graphics Graphics { get; private set; }
        public Link Link { get; private set; }
    }
}
