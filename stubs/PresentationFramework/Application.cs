// Stand-in for WPF's PresentationFramework (added for 114 IssuesProvider's tests): System.Windows.Application, which
// the issue service client keeps as its UI application (Current, or a new one that becomes Current), and its main
// window (the project editor's DMS provider parents its windows to it).
namespace System.Windows
{
    public partial class Application
    {
        public Application()
        {
            Current = this;
        }

        public static Application Current { get; private set; }

        public Window MainWindow { get; set; }
    }
}
