/*
 * Shows the progress image while the browser is loading and hides it when loading ends. The other
 * load events are ignored.
 */
using CefSharp;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace Bentley.Deliverables.WebUI.Handlers
{
    public class LoadHandler : ILoadHandler
    {
        private readonly Image m_progressImage;

        public LoadHandler(Image progressImage)
        {
            m_progressImage = progressImage;
        }

        public void OnLoadingStateChange(IWebBrowser chromiumWebBrowser, LoadingStateChangedEventArgs loadingStateChangedArgs)
        {
            // CEF raises this off the UI thread, so the change is marshalled to the image's
            // dispatcher and waits for it to finish.
            m_progressImage.Dispatcher.Invoke(DispatcherPriority.Normal, (System.Action)(() =>
            {
                // Hidden rather than Collapsed keeps the image's layout space, so the surrounding
                // layout does not shift.
                m_progressImage.Visibility = loadingStateChangedArgs.IsLoading ? Visibility.Visible : Visibility.Hidden;
            }));
        }

        public void OnFrameLoadStart(IWebBrowser chromiumWebBrowser, FrameLoadStartEventArgs frameLoadStartArgs)
        {
        }

        public void OnFrameLoadEnd(IWebBrowser chromiumWebBrowser, FrameLoadEndEventArgs frameLoadEndArgs)
        {
        }

        public void OnLoadError(IWebBrowser chromiumWebBrowser, LoadErrorEventArgs loadErrorArgs)
        {
        }
    }
}
