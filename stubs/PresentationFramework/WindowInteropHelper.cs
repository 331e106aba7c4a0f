// Stand-in for WPF's PresentationFramework (added for the project editor's tests, 062): the native handle of a
// window, which the editor hands to the DMS provider as its dialogs' parent. A window gets a handle of its own when
// first asked; nothing is shown.
namespace System.Windows.Interop
{
    public class WindowInteropHelper
    {
        private static int s_lastHandle = 0x10000;
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<Window, object> s_handles =
            new System.Runtime.CompilerServices.ConditionalWeakTable<Window, object>();
        private readonly Window _window;

        public WindowInteropHelper(Window window)
        {
            _window = window;
        }

        public IntPtr Handle
        {
            get { object handle; return s_handles.TryGetValue(_window, out handle) ? (IntPtr)handle : IntPtr.Zero; }
        }

        public IntPtr EnsureHandle()
        {
            return (IntPtr)s_handles.GetValue(_window, w => new IntPtr(++s_lastHandle));
        }
    }
}
