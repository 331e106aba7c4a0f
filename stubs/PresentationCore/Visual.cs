// Stand-in for WPF's PresentationCore (added for the CAD plug-in's dialog hooks, 111): the visual tree that the hooks
// search for a dialog's controls by their Uid (VisualTreeHelper over each visual's children), UIElement's Uid, its
// command bindings and routed event handlers, which the hooks attach to, and the events the host raises on them (a
// click's mouse button). Nothing is drawn or laid out.
using System.Collections.Generic;

namespace System.Windows.Media
{
    public abstract class Visual : DependencyObject
    {
        protected internal virtual int VisualChildrenCount { get { return 0; } }

        protected internal virtual Visual GetVisualChild(int index)
        {
            throw new ArgumentOutOfRangeException("index");
        }
    }

    public static class VisualTreeHelper
    {
        public static int GetChildrenCount(DependencyObject reference)
        {
            var visual = reference as Visual;
            return visual == null ? 0 : visual.VisualChildrenCount;
        }

        public static DependencyObject GetChild(DependencyObject reference, int childIndex)
        {
            return ((Visual)reference).GetVisualChild(childIndex);
        }
    }
}

namespace System.Windows
{
    public enum RoutingStrategy { Tunnel, Bubble, Direct }

    public sealed class RoutedEvent
    {
        internal RoutedEvent(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    public static class EventManager
    {
        public static RoutedEvent RegisterRoutedEvent(string name, RoutingStrategy routingStrategy, Type handlerType, Type ownerType)
        {
            return new RoutedEvent(name);
        }
    }

    public class RoutedEventArgs : EventArgs
    {
        public RoutedEventArgs()
        {
        }

        public RoutedEventArgs(RoutedEvent routedEvent)
        {
            RoutedEvent = routedEvent;
        }

        public RoutedEvent RoutedEvent { get; set; }
        public object Source { get; set; }
        public bool Handled { get; set; }
    }

    public delegate void RoutedEventHandler(object sender, RoutedEventArgs e);

    // a handler of an element's routed event: the type of the handlers that the Civil export hook takes from the
    // Civil export dialog's buttons (which no host here shows)
    public struct RoutedEventHandlerInfo
    {
        public Delegate Handler { get; }

        internal void InvokeHandler(object target, RoutedEventArgs routedEventArgs)
        {
            Handler.DynamicInvoke(target, routedEventArgs);
        }
    }

    public class UIElement : Media.Visual
    {
        private readonly Dictionary<RoutedEvent, Delegate> _handlers = new Dictionary<RoutedEvent, Delegate>();
        private readonly Input.CommandBindingCollection _commandBindings = new Input.CommandBindingCollection();

        public string Uid { get; set; }

        public Input.CommandBindingCollection CommandBindings { get { return _commandBindings; } }

        public static readonly RoutedEvent PreviewMouseLeftButtonDownEvent = EventManager.RegisterRoutedEvent("PreviewMouseLeftButtonDown", RoutingStrategy.Direct, typeof(Input.MouseButtonEventHandler), typeof(UIElement));

        public event Input.MouseButtonEventHandler PreviewMouseLeftButtonDown
        {
            add { AddHandler(PreviewMouseLeftButtonDownEvent, value); }
            remove { RemoveHandler(PreviewMouseLeftButtonDownEvent, value); }
        }

        public void AddHandler(RoutedEvent routedEvent, Delegate handler)
        {
            Delegate handlers;
            _handlers.TryGetValue(routedEvent, out handlers);
            _handlers[routedEvent] = Delegate.Combine(handlers, handler);
        }

        public void RemoveHandler(RoutedEvent routedEvent, Delegate handler)
        {
            Delegate handlers;
            if (_handlers.TryGetValue(routedEvent, out handlers))
                _handlers[routedEvent] = Delegate.Remove(handlers, handler);
        }

        /// <summary>The element's handlers of the event are called (the host raises the input it gets).</summary>
        public void RaiseEvent(RoutedEventArgs e)
        {
            Delegate handlers;
            if (e.Source == null)
                e.Source = this;
            if (_handlers.TryGetValue(e.RoutedEvent, out handlers) && handlers != null)
                handlers.DynamicInvoke(this, e);
        }
    }
}

namespace System.Windows.Input
{
    public sealed class ExecutedRoutedEventArgs : RoutedEventArgs
    {
        internal ExecutedRoutedEventArgs(ICommand command, object parameter) : base(null)
        {
            Command = command;
            Parameter = parameter;
        }

        public ICommand Command { get; private set; }
        public object Parameter { get; private set; }
    }

    public delegate void ExecutedRoutedEventHandler(object sender, ExecutedRoutedEventArgs e);

    public class CommandBinding
    {
        public CommandBinding(ICommand command)
        {
            Command = command;
        }

        public ICommand Command { get; set; }
        public event ExecutedRoutedEventHandler PreviewExecuted;
    }

    public sealed class CommandBindingCollection : System.Collections.IEnumerable
    {
        private readonly List<CommandBinding> _bindings = new List<CommandBinding>();

        public int Count { get { return _bindings.Count; } }
        public CommandBinding this[int index] { get { return _bindings[index]; } set { _bindings[index] = value; } }
        public System.Collections.IEnumerator GetEnumerator() { return _bindings.GetEnumerator(); }
    }
}
