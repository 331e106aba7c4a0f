// Stand-in for WPF's PresentationFramework (added for 123 SharePointPlugin's tests): System.Windows.Window, the type
// of the owner window that the host hands to IPluginCA.getFolderData; for the CAD plug-in's dialog hooks (111): a
// window shown gets its native window (an HwndSource in the user32 stand-in's table) and is activated, so that the
// thread's CBT hooks see it; DialogResult closes it, after its Closing handlers. Nothing is drawn.
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Controls;
using System.Windows.Interop;

namespace System.Windows
{
    public class Window : ContentControl
    {
        private const int SW_SHOWNORMAL = 1;
        private HwndSource _source;
        private bool? _dialogResult;

        [DllImport("user32.dll")]
        private static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        public string Title { get; set; }

        public event CancelEventHandler Closing;

        public bool? DialogResult
        {
            get { return _dialogResult; }
            set { _dialogResult = value; Close(); }
        }

        public void Show()
        {
            if (_source == null)
                _source = new HwndSource(0, 0, 0, 0, 0, Title, IntPtr.Zero) { RootVisual = this };
            ShowWindow(_source.Handle, SW_SHOWNORMAL);
        }

        public void Close()
        {
            var e = new CancelEventArgs();
            if (Closing != null)
                Closing(this, e);
            if (e.Cancel || _source == null)
                return;
            _source.Dispose();
            _source = null;
        }
    }
}
