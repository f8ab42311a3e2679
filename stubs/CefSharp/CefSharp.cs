// Stand-in for the embedded browser's API (namespaces CefSharp, CefSharp.Handler, CefSharp.Enums).
// Not a browser: see ChromiumWebBrowser for what a load and a script do here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace CefSharp.Enums
{
    [Flags] public enum DragOperationsMask : uint { None = 0, Copy = 1, Link = 2, Generic = 4, Private = 8, Move = 16, Delete = 32, Every = uint.MaxValue }
}

namespace CefSharp
{
    public interface IWebBrowser { }
    public interface IBrowser { }
    public interface IFrame { bool IsMain { get; } }
    internal class Frame : IFrame { public bool IsMain { get; set; } }
    public interface IDragData { }
    public class DraggableRegion { }
    public class BindingOptions { }

    public interface IRequest { string Url { get; } }
    internal class Request : IRequest { public string Url { get; set; } }

    public interface IDragHandler
    {
        bool OnDragEnter(IWebBrowser chromiumWebBrowser, IBrowser browser, IDragData dragData, Enums.DragOperationsMask mask);
        void OnDraggableRegionsChanged(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IList<DraggableRegion> regions);
    }

    public interface IRequestHandler
    {
        IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling);
    }

    public interface IResourceRequestHandler
    {
        IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request);
    }

    /// <summary>Answers a request from a stream.</summary>
    public interface IResourceHandler : IDisposable
    {
        Stream Stream { get; }
        string MimeType { get; }
    }

    public class ResourceHandler : IResourceHandler
    {
        public Stream Stream { get; private set; }
        public string MimeType { get; private set; }
        bool autoDispose;
        public static ResourceHandler FromFilePath(string fileName, string mimeType = null, bool autoDisposeStream = false) =>
            new ResourceHandler { Stream = File.OpenRead(fileName), MimeType = mimeType ?? Cef.GetMimeType(Path.GetExtension(fileName)), autoDispose = autoDisposeStream };
        public void Dispose() { if (autoDispose) Stream?.Dispose(); }
    }

    public class JavascriptResponse { public bool Success { get; set; } public object Result { get; set; } }

    /// <summary>A callback the page hands to a bound object.</summary>
    public interface IJavascriptCallback : IDisposable
    {
        Task<JavascriptResponse> ExecuteAsync(params object[] parms);
    }

    /// <summary>Chromium's network error numbers.</summary>
    public enum CefErrorCode
    {
        None = 0, Failed = -2, Aborted = -3, FileNotFound = -6, TimedOut = -7, ConnectionReset = -101, ConnectionRefused = -102,
        NameNotResolved = -105, InternetDisconnected = -106, ConnectionTimedOut = -118, DnsTimedOut = -803, CacheLockTimeout = -804
    }

    public class FrameLoadEndEventArgs : EventArgs
    {
        public FrameLoadEndEventArgs(IFrame frame, string url, int httpStatusCode) { Frame = frame; Url = url; HttpStatusCode = httpStatusCode; }
        public IFrame Frame { get; }
        public string Url { get; }
        public int HttpStatusCode { get; }
    }

    public class LoadErrorEventArgs : EventArgs
    {
        public LoadErrorEventArgs(IFrame frame, string failedUrl, CefErrorCode errorCode, string errorText) { Frame = frame; FailedUrl = failedUrl; ErrorCode = errorCode; ErrorText = errorText; }
        public IFrame Frame { get; }
        public string FailedUrl { get; }
        public CefErrorCode ErrorCode { get; }
        public string ErrorText { get; }
    }

    public class JavascriptBindingSettings { public bool LegacyBindingEnabled { get; set; } }

    public class JavascriptObjectRepository
    {
        internal readonly Dictionary<string, object> Objects = new Dictionary<string, object>();
        public JavascriptBindingSettings Settings { get; } = new JavascriptBindingSettings();
        /// <summary>
        /// A second Register under a name already bound replaces the object here, and isAsync and
        /// options are ignored; CefSharp throws an ArgumentException for a name already bound.
        /// </summary>
        public void Register(string name, object objectToBind, bool isAsync = false, BindingOptions options = null) => Objects[name] = objectToBind;
        internal object Call(string name, string method, params object[] args)
        {
            var o = Objects[name];
            return o.GetType().GetMethod(method).Invoke(o, args);
        }
    }

    public class CefSettings { }

    public static class Cef
    {
        public static bool IsInitialized { get; private set; }
        /// <summary>
        /// Initialize ignores its settings and only sets IsInitialized, where CefSharp's Initialize
        /// starts the Chromium framework with them. GetMimeType below gives
        /// application/octet-stream for an unknown extension, where CefSharp returns an empty
        /// string.
        /// </summary>
        public static bool Initialize(CefSettings settings) => IsInitialized = true;
        /// <summary>The MIME type of a file extension (with or without its dot).</summary>
        public static string GetMimeType(string extension) => System.Web.MimeMapping.GetMimeMapping("file." + extension.TrimStart('.'));
    }

    public static class WebBrowserExtensions
    {
        /// <summary>Runs the script in the page's main frame without waiting for it.</summary>
        public static void ExecuteScriptAsync(this IWebBrowser browser, string script) => (browser as WinForms.ChromiumWebBrowser)?.RunScript(script);
    }
}

namespace CefSharp.Handler
{
    public class RequestHandler : IRequestHandler
    {
        protected virtual IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling) => null;
        IResourceRequestHandler IRequestHandler.GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling) =>
            GetResourceRequestHandler(chromiumWebBrowser, browser, frame, request, isNavigation, isDownload, requestInitiator, ref disableDefaultHandling);
    }

    public class ResourceRequestHandler : IResourceRequestHandler
    {
        protected virtual IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request) => null;
        IResourceHandler IResourceRequestHandler.GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request) =>
            GetResourceHandler(chromiumWebBrowser, browser, frame, request);
    }
}
