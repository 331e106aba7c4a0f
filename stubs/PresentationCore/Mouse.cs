// Stand-in for WPF's PresentationCore (added for the project editor's tests, 062): the cursor that overrides every
// window's while the editor works (its wait cursor); for the CAD host (111), the mouse whose button it presses on an element.
namespace System.Windows.Input
{
    public sealed class Cursor
    {
        internal Cursor(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    public static class Cursors
    {
        public static Cursor Wait { get; } = new Cursor("Wait");
    }

    public static class Mouse
    {
        public static Cursor OverrideCursor { get; set; }
        public static MouseDevice PrimaryDevice { get; } = new PrimaryMouse();

        private sealed class PrimaryMouse : MouseDevice
        {
        }
    }

    public abstract class InputDevice
    {
    }

    public abstract class MouseDevice : InputDevice
    {
    }

    public enum MouseButton { Left, Middle, Right, XButton1, XButton2 }

    public class InputEventArgs : RoutedEventArgs
    {
        public InputEventArgs(InputDevice inputDevice, int timestamp)
        {
            Device = inputDevice;
            Timestamp = timestamp;
        }

        public InputDevice Device { get; private set; }
        public int Timestamp { get; private set; }
    }

    public class MouseEventArgs : InputEventArgs
    {
        public MouseEventArgs(MouseDevice mouse, int timestamp) : base(mouse, timestamp)
        {
        }
    }

    /// <summary>A mouse button pressed on an element (the CAD host's click on a dialog's button, 111).</summary>
    public class MouseButtonEventArgs : MouseEventArgs
    {
        public MouseButtonEventArgs(MouseDevice mouse, int timestamp, MouseButton button) : base(mouse, timestamp)
        {
            ChangedButton = button;
        }

        public MouseButton ChangedButton { get; private set; }
    }

    public delegate void MouseButtonEventHandler(object sender, MouseButtonEventArgs e);
}
