// Stand-in for WPF's PresentationFramework (added for the CAD plug-in's dialog hooks, 111): the elements of the host's
// drawing compare dialog that the hooks find and change: named elements with their bindings, content and panels that
// hold their children as the visual tree, combo boxes with their items, text and selection, the item templates that
// the hooks give them. Bindings are kept, not evaluated; nothing is drawn or laid out.
using System.Collections;
using System.Collections.Generic;
using System.Windows.Data;
using System.Windows.Media;

namespace System.Windows
{
    public class FrameworkElement : UIElement
    {
        public static readonly DependencyProperty ToolTipProperty = DependencyProperty.Register("ToolTip", typeof(object), typeof(FrameworkElement));
        private readonly Dictionary<DependencyProperty, BindingBase> _bindings = new Dictionary<DependencyProperty, BindingBase>();

        public string Name { get; set; }

        /// <summary>
        /// The binding is kept, never evaluated, unlike WPF, which attaches it and sets the
        /// property from its source.
        /// </summary>
        public BindingExpressionBase SetBinding(DependencyProperty dp, BindingBase binding)
        {
            _bindings[dp] = binding;
            return new BindingExpressionBase(binding);
        }
    }

    public class FrameworkElementFactory
    {
        private readonly Dictionary<DependencyProperty, object> _values = new Dictionary<DependencyProperty, object>();

        public FrameworkElementFactory(Type type)
        {
            Type = type;
        }

        public Type Type { get; set; }

        public void SetValue(DependencyProperty dp, object value) { _values[dp] = value; }

        public void SetBinding(DependencyProperty dp, BindingBase binding) { _values[dp] = binding; }
    }

    public abstract class FrameworkTemplate
    {
        public FrameworkElementFactory VisualTree { get; set; }
    }

    public class DataTemplate : FrameworkTemplate
    {
        public object DataType { get; set; }
    }

    public sealed class PropertyPath
    {
        /// <summary>
        /// The path parameters are ignored here, unlike WPF, which uses them to resolve the indexed
        /// parts of the path.
        /// </summary>
        public PropertyPath(string path, params object[] pathParameters)
        {
            Path = path;
        }

        public string Path { get; set; }
    }
}

namespace System.Windows.Data
{
    public enum BindingMode { TwoWay, OneWay, OneTime, OneWayToSource, Default }

    public enum UpdateSourceTrigger { Default, PropertyChanged, LostFocus, Explicit }

    public abstract class BindingBase
    {
    }

    public class Binding : BindingBase
    {
        public IValueConverter Converter { get; set; }
        public BindingMode Mode { get; set; }
        public UpdateSourceTrigger UpdateSourceTrigger { get; set; }
        public PropertyPath Path { get; set; }
    }

    public class BindingExpressionBase
    {
        internal BindingExpressionBase(BindingBase binding)
        {
            ParentBindingBase = binding;
        }

        public BindingBase ParentBindingBase { get; private set; }
    }

    public class CollectionView : IEnumerable
    {
        public CollectionView(IEnumerable collection)
        {
            SourceCollection = collection;
        }

        public IEnumerable SourceCollection { get; private set; }

        /// <summary>
        /// Count casts the source to ICollection, so a source that is only IEnumerable throws here,
        /// unlike WPF, which counts it by enumerating.
        /// </summary>
        public virtual int Count { get { return ((ICollection)SourceCollection).Count; } }

        IEnumerator IEnumerable.GetEnumerator() { return SourceCollection.GetEnumerator(); }
    }
}

namespace System.Windows.Controls
{
    public class Control : FrameworkElement
    {
    }

    public class ContentControl : Control
    {
        public object Content { get; set; }

        /// <summary>
        /// The content itself is the only visual child, with no template in between, unlike WPF,
        /// where the template's root is the child.
        /// </summary>
        protected override int VisualChildrenCount { get { return Content is Visual ? 1 : 0; } }

        protected override Visual GetVisualChild(int index)
        {
            return index == 0 && Content is Visual ? (Visual)Content : base.GetVisualChild(index);
        }
    }

    public class UIElementCollection : IEnumerable
    {
        private readonly List<UIElement> _elements = new List<UIElement>();

        /// <summary>
        /// Both parents are ignored: added elements get no parent here, unlike WPF, which sets
        /// their visual and logical parent.
        /// </summary>
        public UIElementCollection(UIElement visualParent, FrameworkElement logicalParent)
        {
        }

        public int Count { get { return _elements.Count; } }
        public UIElement this[int index] { get { return _elements[index]; } }
        public int Add(UIElement element) { _elements.Add(element); return _elements.Count - 1; }
        public void Remove(UIElement element) { _elements.Remove(element); }
        public IEnumerator GetEnumerator() { return _elements.GetEnumerator(); }
    }

    public abstract class Panel : FrameworkElement
    {
        private readonly UIElementCollection _children;

        protected Panel()
        {
            _children = new UIElementCollection(this, this);
        }

        public UIElementCollection Children { get { return _children; } }

        protected override int VisualChildrenCount { get { return _children.Count; } }

        protected override Visual GetVisualChild(int index) { return _children[index]; }
    }

    public class DockPanel : Panel
    {
    }

    public class TextBlock : FrameworkElement
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(TextBlock));

        public string Text { get; set; }
    }

    public sealed class ItemCollection : CollectionView
    {
        private readonly List<object> _items;

        internal ItemCollection() : this(new List<object>())
        {
        }

        private ItemCollection(List<object> items) : base(items)
        {
            _items = items;
        }

        public object this[int index] { get { return _items[index]; } }
        public int Add(object newItem) { _items.Add(newItem); return _items.Count - 1; }
    }

    public class ItemsControl : Control
    {
        private readonly ItemCollection _items = new ItemCollection();

        public ItemCollection Items { get { return _items; } }
        public DataTemplate ItemTemplate { get; set; }
    }

    public class SelectionChangedEventArgs : RoutedEventArgs
    {
        public SelectionChangedEventArgs(RoutedEvent id, IList removedItems, IList addedItems) : base(id)
        {
            RemovedItems = removedItems;
            AddedItems = addedItems;
        }

        public IList RemovedItems { get; private set; }
        public IList AddedItems { get; private set; }
    }

    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);

    public class ComboBox : Primitives.Selector
    {
        public string Text { get; set; }
        public bool IsEditable { get; set; }
    }

    public class ListBox : Primitives.Selector
    {
    }

    // the type of the Civil export settings' text boxes that the Civil export hook watches (no host here shows them)
    public class TextBox : Primitives.TextBoxBase
    {
    }

    public class TextChangedEventArgs : RoutedEventArgs
    {
        public TextChangedEventArgs(RoutedEvent id) : base(id)
        {
        }
    }

    public delegate void TextChangedEventHandler(object sender, TextChangedEventArgs e);
}

namespace System.Windows.Controls.Primitives
{
    public abstract class Selector : ItemsControl
    {
        public static readonly RoutedEvent SelectionChangedEvent = EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(Selector));
        private int _selectedIndex = -1;

        public event SelectionChangedEventHandler SelectionChanged;

        public object SelectedItem { get { return _selectedIndex < 0 ? null : Items[_selectedIndex]; } }

        /// <summary>Selects the item at the index (-1: none) and tells the SelectionChanged handlers.</summary>
        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                object removed = SelectedItem;
                _selectedIndex = value;
                // The event fires on every set, even to the same index, and skips handlers added
                // through AddHandler, unlike WPF, which raises the routed event only when the
                // selection really changes.
                if (SelectionChanged != null)
                    SelectionChanged(this, new SelectionChangedEventArgs(SelectionChangedEvent,
                        removed == null ? new object[0] : new[] { removed }, SelectedItem == null ? new object[0] : new[] { SelectedItem }) { Source = this });
            }
        }
    }

    public abstract class TextBoxBase : Control
    {
        public static readonly RoutedEvent TextChangedEvent = EventManager.RegisterRoutedEvent("TextChanged", RoutingStrategy.Bubble, typeof(TextChangedEventHandler), typeof(TextBoxBase));
    }
}
