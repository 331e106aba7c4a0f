// Stand-in for WPF's PresentationFramework (added for the project editor's tests, 062): the controls that the
// editor's view model holds (its data grid, project tree, its filter menu's items) and its message window's buttons, and
// the progress image that the deliverables connector's window holds; types only, nothing is shown.
// For the CAD host's dialogs (111): buttons with their command, labels, tabs.
namespace System.Windows.Controls
{
    public class DataGrid
    {
    }

    public class MenuItem
    {
    }

    public class TreeView
    {
    }

    /// <summary>A button (added for the CAD host's dialogs, 111): its command, which the host runs when it is clicked.</summary>
    public class Button : Primitives.ButtonBase
    {
    }

    public class Label : ContentControl
    {
    }

    /// <summary>Tabs (the CAD host's drawing tabs): their items.</summary>
    public class TabControl : Primitives.Selector
    {
    }

    public class Image : FrameworkElement
    {
    }
}

namespace System.Windows.Controls.Primitives
{
    public abstract class ButtonBase : ContentControl
    {
        public System.Windows.Input.ICommand Command { get; set; }
    }
}
