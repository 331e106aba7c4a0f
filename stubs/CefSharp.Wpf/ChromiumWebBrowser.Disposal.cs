// Stand-in for CefSharp.Wpf's ChromiumWebBrowser (added by H19 for 007): whether the control was disposed.
namespace CefSharp.Wpf
{
    public partial class ChromiumWebBrowser
    {
        public bool IsDisposed { get; private set; }
    }
}
