// Stand-in for CefSharp, added by H16: a page's message to the host (CefSharp.PostMessage in the page's script) and
// a frame's source. Without a renderer there is no page: a frame's source is empty.
namespace CefSharp
{
    using System;
    using System.Threading.Tasks;

    public class JavascriptMessageReceivedEventArgs : EventArgs
    {
        public JavascriptMessageReceivedEventArgs(IFrame frame, object message)
        {
            Frame = frame;
            Message = message;
        }

        public IFrame Frame { get; }
        public object Message { get; }
    }

    public static class FrameExtensions
    {
        public static Task<string> GetSourceAsync(this IFrame frame)
        {
            return Task.FromResult(string.Empty);
        }
    }
}
