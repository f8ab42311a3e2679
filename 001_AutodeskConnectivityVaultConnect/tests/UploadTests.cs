/*
 * Tests ShareViewProxy's upload path: whole uploads through a loaded panel, cancel, and a panel
 * page that never loaded. It also covers the request handler that serves the chosen file to the
 * page, and the progress, completion and error-code handling that fill the upload session. Each
 * test gets its own PanelServer, proxy, panel and a fresh temporary folder named share. Upload
 * wraps UploadFile with CommonProgressDlg.Opened and a 20 ms timer, so a test can read percentages
 * or press Cancel while the call runs; some tests plant a session with SetField to call the
 * proxy's handlers directly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Windows.Forms;
using Autodesk.Connectivity.IDServicesWrapper;
using Autodesk.DataManagement.Client.Framework.Forms;
using CefSharp;
using Connectivity.Common.Vault.Interfaces.ShareView;
using Xunit;
using static Autodesk.Connectivity.VaultConnect.Tests.Support;

namespace Autodesk.Connectivity.VaultConnect.Tests
{
    public class UploadTests : IDisposable
    {
        readonly PanelServer server = new PanelServer();
        readonly ShareViewProxy proxy = new ShareViewProxy(IntPtr.Zero);
        readonly SharedViewsActivityControl control;
        /// <summary>
        /// The unique parent keeps tests apart; the last segment, share, is what the share-private
        /// sibling below is named after.
        /// </summary>
        readonly string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "share")).FullName;

        public UploadTests()
        {
            // The SSO singleton may still fail sign-ins after another test class set FailLogIn.
            IDServicesManaged.GetInstance().FailLogIn = false;
            control = Panel(proxy);
        }

        public void Dispose() { server.Dispose(); DisposePanels(); }

        string NewFile(string name, int size)
        {
            var bytes = new byte[size];
            // Seeding with the size gives the same bytes for the same size, so file contents and
            // their hash are repeatable.
            new Random(size).NextBytes(bytes);
            var path = Path.Combine(folder, name);
            File.WriteAllBytes(path, bytes);
            return path;
        }

        /// <summary>
        /// Uploads, recording each percentage as the progress dialog shows it; the watcher may act on
        /// the open dialog.
        /// </summary>
        IUploadFileResponse Upload(string path, List<int> percents, Action<CommonProgressDlg> watch = null)
        {
            // Every label of an opened dialog records dlg.Percent whenever its text changes, so
            // each shown update adds one entry.
            EventHandler opened = (s, e) =>
            {
                var dlg = (CommonProgressDlg)s;
                foreach (var label in dlg.Controls.OfType<Label>()) label.TextChanged += (l, t) => percents.Add(dlg.Percent);
            };
            // A WinForms timer ticks only when the UI thread processes messages, so watch acts
            // during UploadFile only while that call keeps messages flowing.
            var timer = new Timer { Interval = 20 };
            timer.Tick += (s, e) => Application.OpenForms.OfType<CommonProgressDlg>().ToList().ForEach(dlg => watch?.Invoke(dlg));
            CommonProgressDlg.Opened += opened;
            timer.Start();
            // Opened is static: unhooking in finally keeps later uploads from feeding this list.
            try { return proxy.UploadFile(path); } finally { timer.Stop(); CommonProgressDlg.Opened -= opened; }
        }

        [Fact]
        public void UploadSharesTheFileThroughThePanel()
        {
            Pump(() => control.GetSharedViewsBrowser().IsPageLoaded);
            // The quotes exercise escaping. The sibling file, named as if %41 were decoded to A,
            // differs in size and content, so decoding the name once too often would share the
            // wrong file and fail the hash check.
            var path = NewFile("part 'one' %41.ipt", 400 * 1024);
            NewFile("part 'one' A.ipt", 1000);
            // The expected link and thumbnail carry the content's SHA-1 as lowercase hex without
            // dashes.
            var hash = BitConverter.ToString(SHA1.Create().ComputeHash(File.ReadAllBytes(path))).Replace("-", "").ToLowerInvariant();
            var percents = new List<int>();
            var r = Upload(path, percents);
            Assert.Equal(StatusCode.Succeeded, r.Status);
            Assert.Matches("^[0-9a-f]{32}$", r.UploadedFileID);
            Assert.Equal(new Uri(new Uri(server.Address), "/viewer/" + hash).AbsoluteUri, r.UploadedFileURL);
            Assert.EndsWith("/viewer/v1/viewables/" + hash + "/thumbnail", r.UploadedFileThumbnailURL);
            // At least one percentage lies strictly between 0 and 100, and the recorded order
            // equals its sorted order, so progress never went back.
            Assert.Contains(percents, p => p > 0 && p < 100);
            Assert.Equal(percents.OrderBy(p => p), percents);
        }

        [Fact]
        public void EmptyFilesAreSharedAndTheDialogCloses()
        {
            Pump(() => control.GetSharedViewsBrowser().IsPageLoaded);
            var path = NewFile("empty.bin", 0);
            // Ten rounds on the same proxy, each with its own tick count; 250 ticks of the 20 ms
            // timer is about five seconds after AllowCancel turns false.
            for (int i = 0; i < 10; i++)
            {
                // Once the page reports the upload done, the dialog closes within a poll; one still
                // open long after that has hung, and is closed to end the test.
                int ticksDone = 0;
                var r = Upload(path, new List<int>(), dlg => { if (!dlg.AllowCancel && ++ticksDone == 250) dlg.Close(); });
                Assert.Equal(StatusCode.Succeeded, r.Status);
            }
        }

        /// <summary>
        /// Stands between the page's upload and the bound HostObject: once the upload has reported
        /// progress, it holds it until the proxy has taken the cancel.
        /// </summary>
        class HeldUpload
        {
            /// <summary>
            /// Registered in place of the panel's HostObject, so the page's calls land here and are
            /// forwarded. Only the first progress report blocks, for up to 20 seconds, until
            /// cancelTaken holds; Reported is volatile because the timer's watcher reads it while
            /// progress calls set it.
            /// </summary>
            readonly HostObject host;
            readonly Func<bool> cancelTaken;
            public volatile bool Reported;
            public HeldUpload(HostObject host, Func<bool> cancelTaken) { this.host = host; this.cancelTaken = cancelTaken; }
            public void UpdateUploadProgress(string id, long done, long total)
            {
                host.UpdateUploadProgress(id, done, total);
                if (Reported) return;
                Reported = true;
                System.Threading.SpinWait.SpinUntil(cancelTaken, 20000);
            }
            public void UploadCompleted(string id, string status, int code, string message, string link) => host.UploadCompleted(id, status, code, message, link);
        }

        [Fact]
        public void CancelDuringAnUploadGivesFailed()
        {
            Pump(() => control.GetSharedViewsBrowser().IsPageLoaded);
            var path = NewFile("large.bin", 3 * 1024 * 1024);
            // The cancel counts as taken once the session's response is no longer InProgress.
            var held = new HeldUpload(control.HostObject, () => proxy.GetUploadSessionData().m_UploadFileResponse.Status != StatusCode.InProgress);
            control.GetSharedViewsBrowser().JavascriptObjectRepository.Register("HostObject", held);
            // Cancel is pressed on the first tick after progress was held, so the upload is
            // cancelled mid-transfer and comes back Failed.
            var r = Upload(path, new List<int>(), dlg => { if (held.Reported) dlg.PressCancel(); });
            Assert.Equal(StatusCode.Failed, r.Status);
        }

        [Fact]
        public void UploadWaitsForCancelWhenThePanelPageDidNotLoad()
        {
            Pump(() => control.GetSharedViewsBrowser().IsPageLoaded);
            // A reload against a 503 leaves only the error page, so no page can run the upload.
            server.Status = 503;
            proxy.ReloadSharedViews();
            Pump(() => ErrorBrowser(control) != null);
            var path = NewFile("small.bin", 1000);
            int seen = 0;
            // The dialog stays open until the 20th tick, about 400 ms, presses Cancel; seen >= 20
            // shows nothing closed it sooner, and the result is Failed.
            var r = Upload(path, new List<int>(), dlg => { if (++seen == 20) dlg.PressCancel(); });
            Assert.Equal(StatusCode.Failed, r.Status);
            Assert.True(seen >= 20);
        }

        [Fact]
        public void AMissingFileThrowsBeforeAnyDialog()
        {
            // A missing file throws before any progress dialog opens, leaving none behind.
            Assert.Throws<FileNotFoundException>(() => proxy.UploadFile(Path.Combine(folder, "absent.ipt")));
            Assert.Empty(Application.OpenForms.OfType<CommonProgressDlg>());
        }

        class Req : IRequest { public string Url { get; set; } }

        [Fact]
        public void FileRequestsAreServedFromTheUploadFolderOnly()
        {
            // The handler serves only names under the folder of the session's file. %20 decodes to
            // the 10-byte 'a b.bin'. Encoded ../ escapes, a sibling folder whose path merely
            // starts with the folder's path, a NUL, an absent file and a host other than
            // sharedview all give null.
            var path = NewFile("a b.bin", 10);
            File.WriteAllText(Path.Combine(folder, "..", "other.txt"), "secret");
            File.WriteAllText(Directory.CreateDirectory(folder + "-private").FullName + "/secret.txt", "secret");
            SetField(proxy, "m_UploadSessionData", new ShareViewProxy.UploadSessionData(path));
            IRequestHandler handler = new SharedViewsLocalFileRequestHandler(control);
            IResourceHandler Serve(string url)
            {
                bool disable = false;
                var request = new Req { Url = url };
                // Null browser and frame are enough for the handler; null from either step means
                // the request is not served locally.
                return handler.GetResourceRequestHandler(null, null, null, request, true, false, null, ref disable)?.GetResourceHandler(null, null, null, request);
            }
            using (var served = Serve("https://sharedview/a%20b.bin")) Assert.Equal(10, served.Stream.Length);
            Assert.Null(Serve("https://sharedview/..%2Fother.txt"));
            Assert.Null(Serve("https://sharedview/..%2Fshare-private%2Fsecret.txt"));
            Assert.Null(Serve("https://sharedview/absent.bin"));
            Assert.Null(Serve("https://sharedview/a%00b.bin"));
            Assert.Null(Serve("http://127.0.0.1:9/a%20b.bin"));
            // A relative session path is resolved against the current directory when the session
            // is built: the directory is restored before serving, yet the file is still found and
            // escapes still fail.
            var cwd = Environment.CurrentDirectory;
            Environment.CurrentDirectory = folder;
            try { SetField(proxy, "m_UploadSessionData", new ShareViewProxy.UploadSessionData("a b.bin")); }
            finally { Environment.CurrentDirectory = cwd; }
            using (var served = Serve("https://sharedview/a%20b.bin")) Assert.Equal(10, served.Stream.Length);
            Assert.Null(Serve("https://sharedview/..%2Fother.txt"));
        }

        class Reporter : ICommonProgressReporter
        {
            public readonly List<(int percent, string text3)> Reports = new List<(int, string)>();
            public bool CancellationPending => false;
            public string DialogTitle => "t";
            public string Text1 => "1";
            public string Text2 => "2";
            public void ReportProgress(int percent, string dialogTitle, string text1, string text2, string text3) => Reports.Add((percent, text3));
        }

        [Fact]
        public void ProgressAndCompletionFillTheSession()
        {
            var session = new ShareViewProxy.UploadSessionData(NewFile("x.bin", 10));
            var reporter = new Reporter();
            session.m_ProgressReporter = reporter;
            SetField(proxy, "m_UploadSessionData", session);
            // 1023 of 2048 is 49.95 percent, reported as 49, so the percentage is cut down, not
            // rounded, and text3 repeats it.
            proxy.UpdateUploadProgress(1023, 2048);
            Assert.Equal((49, "49% processed"), reporter.Reports.Single());

            // Completion sets the status from the status string and the reason from the code even
            // on success: code 3 gives UploadInternalServerError. The thumbnail URL is built from
            // the link's last segment, abc.
            proxy.UploadCompleted(null, "id1", "SUCCESS", 3, "", "http://127.0.0.1/viewer/abc");
            var r = session.m_UploadFileResponse;
            Assert.Equal((StatusCode.Succeeded, ReasonCode.UploadInternalServerError, "id1"), (r.Status, r.Reason, r.UploadedFileID));
            Assert.EndsWith("/viewables/abc/thumbnail", r.UploadedFileThumbnailURL);
            // FAILED after a success, and later a null status, both set Pending with the code's
            // reason (0 gives UploadBadRequest, 1 UploadForbidden); a null link leaves the
            // thumbnail URL null.
            proxy.UploadCompleted(null, "id1", "FAILED", 0, "", "");
            Assert.Equal((StatusCode.Pending, ReasonCode.UploadBadRequest), (session.m_UploadFileResponse.Status, session.m_UploadFileResponse.Reason));
            session.m_UploadFileResponse.Status = StatusCode.InProgress;
            proxy.UploadCompleted(null, "id1", null, 1, "", null);
            Assert.Equal((StatusCode.Pending, ReasonCode.UploadForbidden, null), (session.m_UploadFileResponse.Status, session.m_UploadFileResponse.Reason, session.m_UploadFileResponse.UploadedFileThumbnailURL));
        }

        [Fact]
        public void ErrorCodesMapToReasons()
        {
            // Codes -1 to 8: codes 0 to 7 map in order to the reasons below, while -1 and 8 fall
            // outside and give Unknown.
            var reasons = Enumerable.Range(-1, 10).Select(proxy.ErrorCodeToReasonCode).ToArray();
            Assert.Equal(new[] { ReasonCode.Unknown, ReasonCode.UploadBadRequest, ReasonCode.UploadForbidden, ReasonCode.UploadUnsupportedMediaType,
                ReasonCode.UploadInternalServerError, ReasonCode.UploadBadGateway, ReasonCode.UploadServiceUnavailable, ReasonCode.UploadGatewayTimeout,
                ReasonCode.UploadVersionNotsupported, ReasonCode.Unknown }, reasons);
        }

        [Fact]
        public void OnlyACancelledTaskMakesAFailedResponse()
        {
            Assert.Equal(StatusCode.Failed, new ShareViewProxy.UploadFileResponse(typeof(TaskCanceledException)).Status);
            Assert.Equal(StatusCode.Pending, new ShareViewProxy.UploadFileResponse(typeof(InvalidOperationException)).Status);
        }
    }
}
