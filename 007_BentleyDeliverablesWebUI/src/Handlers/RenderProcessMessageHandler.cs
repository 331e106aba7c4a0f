/*
 * Re-raises CEF's JavaScript context creation and release as .NET events carrying the frame
 * concerned. Subscribers can then react, for example by reinstalling script objects each time a
 * frame gets a fresh context.
 */
using CefSharp;

namespace Bentley.Deliverables.WebUI.Handlers
{
    internal class RenderProcessMessageHandler : IRenderProcessMessageHandler
    {
        public event System.EventHandler<ContextEventArgs> OnJsContextCreated;

        public event System.EventHandler<ContextEventArgs> OnJsContextReleased;

        public void OnContextCreated(IWebBrowser browserControl, IBrowser browser, IFrame frame)
        {
            // The sender is always null, so subscribers must read the frame from the event args.
            OnJsContextCreated?.Invoke(null, new ContextEventArgs(frame));
        }

        public void OnContextReleased(IWebBrowser browserControl, IBrowser browser, IFrame frame)
        {
            OnJsContextReleased?.Invoke(null, new ContextEventArgs(frame));
        }

        public void OnFocusedNodeChanged(IWebBrowser browserControl, IBrowser browser, IFrame frame, IDomNode node)
        {
        }

        public void OnUncaughtException(IWebBrowser browserControl, IBrowser browser, IFrame frame, JavascriptException exception)
        {
        }
    }

    public class ContextEventArgs : System.EventArgs
    {
        public IFrame Frame { get; set; }

        public ContextEventArgs(IFrame frame)
        {
            this.Frame = frame;
        }
    }
}
