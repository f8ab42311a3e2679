// Stand-in for the embedded browser control (namespace CefSharp.WinForms). A plain control, not a
// renderer: it starts once its window exists; a load asks the request handler first (a resource handler
// answers from its stream), else reads a file: page from disk or makes a real HTTP request (and loads
// the page's iframes), then raises FrameLoadEnd or LoadError for each frame from a background thread.
// Of the panel page's script it plays the two functions the component calls.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;

namespace CefSharp.WinForms
{
    public class ChromiumWebBrowser : Control, IWebBrowser
    {
        int navigation;
        readonly ConcurrentFlags cancelled = new ConcurrentFlags();

        public ChromiumWebBrowser(string address) { Address = address; }

        public string Address { get; private set; }
        public IDragHandler DragHandler { get; set; }
        public IRequestHandler RequestHandler { get; set; }
        public bool IsBrowserInitialized { get; private set; }
        /// <summary>True once a page has loaded with a status in 200-299; scripts run only then.</summary>
        public bool IsPageLoaded { get; private set; }
        public JavascriptObjectRepository JavascriptObjectRepository { get; } = new JavascriptObjectRepository();
        public event EventHandler<LoadErrorEventArgs> LoadError;
        public event EventHandler<FrameLoadEndEventArgs> FrameLoadEnd;

        public void Load(string url)
        {
            if (IsDisposed) return;
            Address = url;
            IsPageLoaded = false;
            var id = Interlocked.Increment(ref navigation);
            if (IsBrowserInitialized) Run(() => Navigate(url, id));
        }

        /// <summary>The browser starts with its window, as the real one does, and loads the address it was given.</summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (IsBrowserInitialized) return;
            IsBrowserInitialized = true;
            if (Address.Length > 0) Load(Address);
        }

        public void Reload() => Load(Address);

        /// <summary>The browser works on threads of its own, as the real one does.</summary>
        static void Run(ThreadStart work) => new Thread(work) { IsBackground = true }.Start();

        void Navigate(string url, int id, bool main = true)
        {
            int status; CefErrorCode error = CefErrorCode.None; string text = null, page = null;
            using (var handler = Resource(url))
            {
                if (handler != null) status = 200;
                else if (url.StartsWith("file:", StringComparison.OrdinalIgnoreCase))
                {
                    status = File.Exists(new Uri(url).LocalPath) ? 200 : 0;
                    if (status == 0) error = CefErrorCode.FileNotFound;
                }
                else status = Http(url, out error, out text, out page);
            }
            // The frames an HTTP page embeds load before the page itself ends loading.
            if (main && page != null)
                foreach (Match m in Regex.Matches(page, @"<iframe\b[^>]*\bsrc=""([^""]*)""", RegexOptions.IgnoreCase))
                    Navigate(new Uri(new Uri(url), m.Groups[1].Value).AbsoluteUri, id, false);
            if (id != navigation) return;
            var frame = new Frame { IsMain = main };
            if (main && IsHandleCreated) BeginInvoke((Action)Invalidate);
            if (error != CefErrorCode.None) LoadError?.Invoke(this, new LoadErrorEventArgs(frame, url, error, text ?? error.ToString()));
            else
            {
                if (main) IsPageLoaded = status >= 200 && status <= 299;
                FrameLoadEnd?.Invoke(this, new FrameLoadEndEventArgs(frame, url, status));
            }
        }

        /// <summary>Not a renderer: shows the address of the page and whether it loaded.</summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, (IsPageLoaded ? "Loaded " : "Not loaded ") + Address, Font, ClientRectangle, ForeColor, TextFormatFlags.WordBreak | TextFormatFlags.NoPrefix);
        }

        IResourceHandler Resource(string url)
        {
            var request = new Request { Url = url };
            bool disableDefault = false;
            return RequestHandler?.GetResourceRequestHandler(this, null, null, request, true, false, null, ref disableDefault)?.GetResourceHandler(this, null, null, request);
        }

        static int Http(string url, out CefErrorCode error, out string text, out string page)
        {
            error = CefErrorCode.None; text = null; page = null;
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Timeout = 15000;
            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    page = reader.ReadToEnd();
                    return (int)response.StatusCode;
                }
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse r)
            {
                using (r) return (int)r.StatusCode;
            }
            catch (WebException ex)
            {
                text = ex.Message;
                var socket = ex.InnerException as SocketException;
                switch (ex.Status)
                {
                    case WebExceptionStatus.NameResolutionFailure: error = CefErrorCode.NameNotResolved; break;
                    case WebExceptionStatus.Timeout: error = CefErrorCode.TimedOut; break;
                    case WebExceptionStatus.RequestCanceled: error = CefErrorCode.Aborted; break;
                    case WebExceptionStatus.ConnectFailure:
                        error = socket?.SocketErrorCode == SocketError.HostNotFound ? CefErrorCode.NameNotResolved
                            : socket?.SocketErrorCode == SocketError.TimedOut ? CefErrorCode.ConnectionTimedOut : CefErrorCode.ConnectionRefused;
                        break;
                    default: error = CefErrorCode.Failed; break;
                }
                return 0;
            }
        }

        /// <summary>
        /// On a loaded panel page: startUpload(id, name, name, size, url) reads url through the request
        /// handlers in chunks, reporting each to the bound HostObject, and window.cancelUpload(id) stops it.
        /// Elsewhere scripts do nothing.
        /// </summary>
        internal void RunScript(string script)
        {
            if (!IsPageLoaded) return;
            var m = Regex.Match(script, @"^\s*(?:window\.)?(\w+)\((.*)\)\s*;?\s*$", RegexOptions.Singleline);
            if (!m.Success) return;
            var args = Regex.Matches(m.Groups[2].Value, @"'((?:[^'\\]|\\.)*)'").Cast<Match>()
                .Select(a => Regex.Replace(a.Groups[1].Value, @"\\(.)", "$1")).ToArray();
            if (m.Groups[1].Value == "startUpload" && args.Length == 5) Run(() => Upload(args[0], args[4]));
            else if (m.Groups[1].Value == "cancelUpload" && args.Length == 1) cancelled.Set(args[0]);
        }

        void Upload(string id, string url)
        {
            using (var handler = Resource(url))
            {
                if (handler == null)
                {
                    JavascriptObjectRepository.Call("HostObject", "UploadCompleted", id, "FAILED", 0, "File not found", "");
                    return;
                }
                var stream = handler.Stream;
                long total = stream.Length, done = 0;
                var buffer = new byte[64 * 1024];
                using (var sha = SHA1.Create())
                {
                    for (int n; (n = stream.Read(buffer, 0, buffer.Length)) > 0;)
                    {
                        if (cancelled.Take(id)) return;
                        sha.TransformBlock(buffer, 0, n, null, 0);
                        done += n;
                        JavascriptObjectRepository.Call("HostObject", "UpdateUploadProgress", id, done, total);
                        Thread.Sleep(20);
                    }
                    sha.TransformFinalBlock(buffer, 0, 0);
                    var viewer = new Uri(new Uri(Address), "/viewer/" + BitConverter.ToString(sha.Hash).Replace("-", "").ToLowerInvariant());
                    JavascriptObjectRepository.Call("HostObject", "UploadCompleted", id, "SUCCESS", -1, "", viewer.AbsoluteUri);
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            Interlocked.Increment(ref navigation);
            base.Dispose(disposing);
        }

        class ConcurrentFlags
        {
            readonly System.Collections.Concurrent.ConcurrentDictionary<string, bool> flags = new System.Collections.Concurrent.ConcurrentDictionary<string, bool>();
            public void Set(string key) => flags[key] = true;
            public bool Take(string key) => flags.TryRemove(key, out _);
        }
    }
}
