// Stand-in for WPF's PresentationFramework (added for the project editor's tests, 062): the controls that the
// editor's view model holds (its data grid, project tree, its filter menu's items) and its message window's buttons, and
// the progress image that the deliverables connector's window holds; types only, nothing is shown.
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

    public class Button
    {
    }

    public class Image : FrameworkElement
    {
    }
}
