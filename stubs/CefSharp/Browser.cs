// Stand-in for CefSharp (the embedded Chromium browser; not served, and a renderer is not rebuilt): the browser,
// frame, request and download objects, the start-up (Cef, CefSettings) and the resource handler, with the members
// that built code uses. Without a renderer, Cef.Initialize reports failure and no browser is ever created.
namespace CefSharp
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.IO;
    using System.Net;
    using System.Threading.Tasks;

    public interface IWebBrowser : IDisposable
    {
        bool IsBrowserInitialized { get; }
        IJavascriptObjectRepository JavascriptObjectRepository { get; }
        void Load(string url);
        IBrowser GetBrowser();
    }

    public interface IJavascriptObjectRepository
    {
        void Register(string name, object objectToBind, bool isAsync, BindingOptions options = null);
    }

    public class BindingOptions
    {
    }

    public interface IBrowser : IDisposable
    {
        IFrame FocusedFrame { get; }
        bool IsPopup { get; }
        IFrame MainFrame { get; }
        IBrowserHost GetHost();
        IFrame GetMainFrame();
        void Reload(bool ignoreCache = false);
        void CloseBrowser(bool forceClose);
    }

    public interface IBrowserHost
    {
        void Print();
        void ShowDevTools();
        void SendKeyEvent(KeyEvent keyEvent);
        void SendMouseClickEvent(int x, int y, MouseButtonType mouseButtonType, bool mouseUp, int clickCount, CefEventFlags modifiers);
    }

    public interface IFrame : IDisposable
    {
        long Identifier { get; }
        bool IsMain { get; }
        string Name { get; }
        string Url { get; }
        void Cut();
        void Copy();
        void Paste();
        void Delete();
        void Undo();
        void SelectAll();
        void ExecuteJavaScriptAsync(string code);
        Task<JavascriptResponse> EvaluateScriptAsync(string script, TimeSpan? timeout = null);
    }

    public interface IRequest
    {
        string Url { get; set; }
        NameValueCollection Headers { get; set; }
        void SetHeaderByName(string name, string value, bool overwrite);
    }

    public interface IResponse
    {
        int StatusCode { get; set; }
    }

    public interface ICookieManager
    {
        bool DeleteCookies(string url = null, string name = null);
    }

    public class JavascriptResponse
    {
        public bool Success { get; set; }
        public string Message { get; set; }
        public object Result { get; set; }
    }

    public class JavascriptException
    {
        public string Message { get; set; }
    }

    public class DownloadItem
    {
        public int Id { get; set; }
        public string Url { get; set; }
        public string OriginalUrl { get; set; }
        public string SuggestedFileName { get; set; }
        public string FullPath { get; set; }
        public bool IsInProgress { get; set; }
        public bool IsComplete { get; set; }
        public bool IsCancelled { get; set; }
        public long CurrentSpeed { get; set; }
        public int PercentComplete { get; set; }
        public long TotalBytes { get; set; }
        public long ReceivedBytes { get; set; }
        public DateTime? StartTime { get; set; }
        public DateTime? EndTime { get; set; }
    }

    public struct KeyEvent
    {
        public KeyEventType Type { get; set; }
        public int WindowsKeyCode { get; set; }
    }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Drops canGoBack and canGoForward, so this class has no CanGoBack or CanGoForward
        /// properties, unlike CefSharp's class, which exposes both.
        /// </summary>
        public LoadingStateChangedEventArgs(IBrowser browser, bool canGoBack, bool canGoForward, bool isLoading)
        {
            Browser = browser;
            IsLoading = isLoading;
        }

        public IBrowser Browser { get; }
        public bool IsLoading { get; }
    }

    public class FrameLoadStartEventArgs : EventArgs
    {
        public IBrowser Browser { get; set; }
        public IFrame Frame { get; set; }
        public string Url { get; set; }
    }

    public class FrameLoadEndEventArgs : EventArgs
    {
        public IBrowser Browser { get; set; }
        public IFrame Frame { get; set; }
        public string Url { get; set; }
        public int HttpStatusCode { get; set; }
    }

    public class LoadErrorEventArgs : EventArgs
    {
        public IBrowser Browser { get; set; }
        public IFrame Frame { get; set; }
        public CefErrorCode ErrorCode { get; set; }
        public string ErrorText { get; set; }
        public string FailedUrl { get; set; }
    }

    public class ConsoleMessageEventArgs : EventArgs
    {
        public LogSeverity Level { get; set; }
        public string Message { get; set; }
        public string Source { get; set; }
        public int Line { get; set; }
    }

    public class TitleChangedEventArgs : EventArgs
    {
        public string Title { get; set; }
    }

    /// <summary>Serves a response from a stream: the custom scheme's documents and error pages.</summary>
    public class ResourceHandler : IResourceHandler, IDisposable
    {
        private static readonly Dictionary<string, string> s_mimeTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { ".html", "text/html" }, { ".htm", "text/html" }, { ".txt", "text/plain" }, { ".pdf", "application/pdf" },
            { ".png", "image/png" }, { ".jpg", "image/jpeg" }, { ".jpeg", "image/jpeg" }, { ".gif", "image/gif" },
            { ".json", "application/json" }, { ".xml", "text/xml" }, { ".js", "application/javascript" }, { ".css", "text/css" },
        };

        public ResourceHandler(string mimeType, Stream stream, bool autoDisposeStream)
        {
            MimeType = mimeType;
            Stream = stream;
            AutoDisposeStream = autoDisposeStream;
        }

        public string MimeType { get; set; }
        public Stream Stream { get; set; }
        public bool AutoDisposeStream { get; set; }
        public int StatusCode { get; set; } = 200;
        public string StatusText { get; set; } = "OK";
        public NameValueCollection Headers { get; } = new NameValueCollection();

        /// <summary>
        /// Only the dozen extensions in s_mimeTypes map to a type here, and any other extension
        /// gets application/octet-stream. CefSharp's own table covers far more extensions.
        /// </summary>
        public static string GetMimeType(string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return "application/octet-stream";
            }
            if (!extension.StartsWith("."))
            {
                extension = "." + extension;
            }
            return s_mimeTypes.TryGetValue(extension, out string mime) ? mime : "application/octet-stream";
        }

        public static IResourceHandler FromFilePath(string fileName, string mimeType = null, bool autoDisposeStream = false)
        {
            return new ResourceHandler(mimeType ?? GetMimeType(Path.GetExtension(fileName)), File.OpenRead(fileName), autoDisposeStream);
        }

        public static IResourceHandler ForErrorMessage(string error, HttpStatusCode statusCode)
        {
            var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(error));
            return new ResourceHandler("text/html", stream, true) { StatusCode = (int)statusCode, StatusText = statusCode.ToString() };
        }

        public void Dispose()
        {
            if (AutoDisposeStream)
            {
                Stream?.Dispose();
            }
        }
    }

    public class CefCustomScheme
    {
        public string SchemeName { get; set; }
        public string DomainName { get; set; }
        public ISchemeHandlerFactory SchemeHandlerFactory { get; set; }
        public bool IsSecure { get; set; }
        public bool IsCorsEnabled { get; set; }
        public bool IsFetchEnabled { get; set; }
        public bool IsCSPBypassing { get; set; }
    }

    public class CefSettings
    {
        public string RootCachePath { get; set; }
        public string CachePath { get; set; }
        public bool PersistSessionCookies { get; set; }
        public string Locale { get; set; }
        public string AcceptLanguageList { get; set; }
        public int RemoteDebuggingPort { get; set; }
        public IDictionary<string, string> CefCommandLineArgs { get; } = new Dictionary<string, string>();
        public IList<CefCustomScheme> CefCustomSchemes { get; } = new List<CefCustomScheme>();

        public void RegisterScheme(CefCustomScheme scheme)
        {
            CefCustomSchemes.Add(scheme);
        }

        /// <summary>
        /// Sets only disable-gpu-compositing. CefSharp's method also adds other command-line
        /// switches for off-screen rendering.
        /// </summary>
        public void SetOffScreenRenderingBestPerformanceArgs()
        {
            CefCommandLineArgs["disable-gpu-compositing"] = "1";
        }
    }

    public static class CefSharpSettings
    {
        public static bool ConcurrentTaskExecution { get; set; }
    }

    /// <summary>The browser engine's start and end. There is no engine here: Initialize reports failure.</summary>
    public static class Cef
    {
        /// <summary>
        /// These are fixed placeholder versions. CefSharp reports the versions of the loaded
        /// library and browser engine.
        /// </summary>
        public static string CefSharpVersion => "0.0.0";
        public static string CefVersion => "0.0.0";
        public static bool IsInitialized { get; private set; }

        /// <summary>
        /// Ignores the settings, always returns false and leaves IsInitialized false. CefSharp
        /// starts the browser engine here and returns true when that succeeds.
        /// </summary>
        public static bool Initialize(CefSettings settings)
        {
            IsInitialized = false;
            return false;
        }

        public static void Shutdown()
        {
            IsInitialized = false;
        }
    }

    public static partial class WebBrowserExtensions
    {
        public static void ExecuteScriptAsync(this IWebBrowser browser, string script)
        {
            throw new InvalidOperationException("No browser engine: the browser was never initialized.");
        }

        public static void ExecuteScriptAsync(this IWebBrowser browser, string methodName, params object[] args)
        {
            throw new InvalidOperationException("No browser engine: the browser was never initialized.");
        }

        public static Task<JavascriptResponse> EvaluateScriptAsync(this IWebBrowser browser, string script, TimeSpan? timeout = null)
        {
            return Task.FromResult(new JavascriptResponse { Success = false, Message = "No browser engine." });
        }
    }

    public enum CefMenuCommand { NotFound = -1, Reload = 102, ReloadNoCache = 103, Undo = 109, Cut = 112, Copy = 113, Paste = 114, Delete = 115, SelectAll = 116, Print = 131 }
    [Flags] public enum CefEventFlags { None = 0, LeftMouseButton = 1 << 4 }
    [Flags] public enum ContextMenuEditState { None = 0, CanUndo = 1, CanRedo = 2, CanCut = 4, CanCopy = 8, CanPaste = 16, CanDelete = 32, CanSelectAll = 64 }
    [Flags] public enum ContextMenuType { None = 0, Page = 1, Frame = 2, Link = 4, Media = 8, Selection = 16, Editable = 32 }
    public enum CefFileDialogMode { Open, OpenMultiple, OpenFolder, Save }
    [Flags] public enum CefFileDialogFlags { None = 0 }
    public enum CefJsDialogType { Alert, Confirm, Prompt }
    public enum WindowOpenDisposition { Unknown, CurrentTab, SingletonTab, NewForegroundTab, NewBackgroundTab, NewPopup, NewWindow }
    public enum CefErrorCode { None = 0, Failed = -2, Aborted = -3 }
    public enum CefTerminationStatus { AbnormalTermination, ProcessWasKilled, ProcessCrashed, OutOfMemory }
    public enum CefReturnValue { Cancel, Continue, ContinueAsync }
    public enum UrlRequestStatus { Unknown, Success, IoPending, Canceled, Failed }
    public enum KeyEventType { RawKeyDown, KeyDown, KeyUp, Char }
    public enum MouseButtonType { Left, Middle, Right }
    public enum LogSeverity { Default, Verbose, Info, Warning, Error, Fatal, Disable = 99 }
}
