// Stand-in for WPF's PresentationFramework (added for the project editor's tests, 062): the interfaces by which
// compiled XAML connects a window's named elements and style events; the editor's windows implement them.
namespace System.Windows.Markup
{
    public interface IComponentConnector
    {
        void Connect(int connectionId, object target);
        void InitializeComponent();
    }

    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
