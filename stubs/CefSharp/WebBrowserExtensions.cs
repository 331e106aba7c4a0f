// Stand-in for CefSharp's extension methods on the browser (added by H19 for 007): print through the browser's host,
// the main frame and reload of the browser that a control shows (none while no browser engine runs).
namespace CefSharp
{
    public static partial class WebBrowserExtensions
    {
        public static void Print(this IBrowser browser) => browser.GetHost().Print();

        public static IFrame GetMainFrame(this IWebBrowser browser) => browser.GetBrowser()?.MainFrame;

        public static void Reload(this IWebBrowser browser, bool ignoreCache) => browser.GetBrowser()?.Reload(ignoreCache);
    }
}
