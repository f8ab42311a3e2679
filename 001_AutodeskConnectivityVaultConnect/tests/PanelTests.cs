/*
 * Tests how the panel control loads, fails and recovers: the panel address and its query, endpoint
 * overrides, the error page chosen for each failure, frames inside the page, reloads after an
 * error or a stray load, and theme changes. Each test serves the panel from its own PanelServer,
 * which points SharedViewsURI at itself. It builds the panel through Support.Panel and pumps the
 * message loop until the browser or error page it waits for is ready. The error page is found as a
 * visible browser child other than the panel browser, so hiding it and removing it look the same
 * here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Connectivity.WebServicesTools;
using Autodesk.DataManagement.Client.Framework.Forms.SkinUtils;
using Connectivity.Common.Vault.Interfaces.ShareView;
using Xunit;
using static Autodesk.Connectivity.VaultConnect.Tests.Support;

namespace Autodesk.Connectivity.VaultConnect.Tests
{
    /// <summary>
    /// Servers live in using blocks inside each test; only the panels, kept in Support's list, need
    /// closing here.
    /// </summary>
    public class PanelTests : IDisposable
    {
        public void Dispose() => DisposePanels();

        [Fact]
        public void PanelLoadsItsAddressWithLanguageSchemeAndProduct()
        {
            using (var server = new PanelServer())
            {
                var log = new List<string>();
                var proxy = new ShareViewProxy(IntPtr.Zero);
                proxy.OnLog += (op, msg, err) => log.Add(op + (err ? " error" : ""));
                var control = Panel(proxy);
                var browser = control.GetSharedViewsBrowser();
                Pump(() => browser.IsPageLoaded);
                // The address is the server's SharedViewsURI with lang, scheme and product
                // appended; scheme=light holds because the theme test restores LIGHT.
                Assert.StartsWith(server.Address + "?lang=", browser.Address);
                Assert.Contains("&scheme=light&product=vault", browser.Address);
                Assert.Null(ErrorBrowser(control));
                // A clean load logs exactly one operation, and not as an error.
                Assert.Equal(new[] { "LoadActivityPanel" }, log);
                Assert.NotNull(control.HostObject);
            }
        }

        [Fact]
        public void EndPointSettingsOverrideTheBuiltInAddresses()
        {
            SetSetting("SharedViewsURI", "http://127.0.0.1:9/x");
            // With the ForgeSimpleShareURI key removed, EndPointInfo falls back to its staging
            // address, while the SharedViewsURI override is taken as written; an EndPointType the
            // enum does not define throws.
            SetSetting("ForgeSimpleShareURI", null);
            var info = new EndPointInfo(EndPointType.Staging);
            Assert.Equal("http://127.0.0.1:9/x", info.SharedViewsURI.OriginalString);
            Assert.Contains("-stg.", info.ForgeSimpleShareURI.Host);
            Assert.Contains("staging", info.BaseThumbnailURI.Host);
            Assert.Throws<ArgumentOutOfRangeException>(() => new EndPointInfo((EndPointType)42));
        }

        [Fact]
        public void FailedLoadsAndBadStatusesShowTheMatchingErrorPage()
        {
            // Each case gets a fresh server with the given status. An address override must be set
            // after the server exists, because the server's constructor overwrites SharedViewsURI;
            // a null address keeps the server's own. Panels are disposed before the server closes,
            // so the next case starts with none.
            string ErrorAfterLoad(string address, int status)
            {
                using (var server = new PanelServer { Status = status })
                {
                    if (address != null) SetSetting("SharedViewsURI", address);
                    var control = Panel(new ShareViewProxy(IntPtr.Zero));
                    Pump(() => ErrorBrowser(control) != null);
                    var error = ErrorBrowser(control).Address;
                    DisposePanels();
                    return error;
                }
            }
            // 503 and 504 map to ServiceNotAvailable and TimeOut. The reserved .invalid domain
            // never resolves, giving InternetDisconnected; the loopback port-9 address, where the
            // test starts no server, gives ServiceNotAvailable even though the running server
            // answers 200.
            Assert.EndsWith("err=ServiceNotAvailable", ErrorAfterLoad(null, 503));
            Assert.EndsWith("err=TimeOut", ErrorAfterLoad(null, 504));
            Assert.EndsWith("err=InternetDisconnected", ErrorAfterLoad("http://panel.invalid/", 200));
            Assert.EndsWith("err=ServiceNotAvailable", ErrorAfterLoad("http://127.0.0.1:9/", 200));
        }

        [Fact]
        public void FramesInThePanelPageNeitherShowTheErrorPageNorCountAsCrossSite()
        {
            // The frame server is created first so its address can go into the page's first
            // iframe; the second iframe points at loopback port 9. A 404 in one frame and a failed
            // load in the other must not bring up the error page.
            using (var frame = new PanelServer { Status = 404 })
            using (var server = new PanelServer { Page = $"<iframe src=\"{frame.Address}other\"></iframe><iframe src=\"http://127.0.0.1:9/\"></iframe>" })
            {
                var proxy = new ShareViewProxy(IntPtr.Zero);
                var control = Panel(proxy);
                var browser = control.GetSharedViewsBrowser();
                Pump(() => browser.IsPageLoaded);
                // One request shows the 404 frame was really fetched.
                Assert.Equal(1, frame.Requests);
                Assert.Null(ErrorBrowser(control));
                // An explicit error followed by a reload keeps the same browser object, so neither
                // frame load was treated as a load away from the panel.
                proxy.DisplayErrorInSharedViewsPanel(SharedViewsErrorType.TimeOut);
                proxy.ReloadSharedViews();
                Assert.Same(browser, control.GetSharedViewsBrowser());
            }
        }

        [Fact]
        public void ErrorPageAddressCarriesLanguageSchemeAndError()
        {
            // The error page is the local file ErrorPage/Error.html with lang, scheme and err in
            // that order; lang may be empty.
            var url = HtmlErrorPageHelper.Instance.BuildErrorPageUrl(SharedViewsErrorType.TimeOut);
            Assert.Matches(@"^file:///.*/ErrorPage/Error\.html\?lang=[^&]*&scheme=light&err=TimeOut$", url);
        }

        [Fact]
        public void ReloadAfterAnErrorShowsThePanelAgainInTheSameBrowser()
        {
            using (var server = new PanelServer())
            {
                var proxy = new ShareViewProxy(IntPtr.Zero);
                var control = Panel(proxy);
                var browser = control.GetSharedViewsBrowser();
                Pump(() => browser.IsPageLoaded);
                // Showing an error hides the panel browser rather than disposing it, and shows the
                // error browser with err in its address.
                proxy.DisplayErrorInSharedViewsPanel(SharedViewsErrorType.NetworkNotAvailable);
                Assert.False(browser.Visible);
                Assert.EndsWith("err=NetworkNotAvailable", ErrorBrowser(control).Address);
                // The error page's refresh reuses, unhides and reloads the same browser; the final
                // pump waits for that reload to finish.
                control.HostObject.ErrorPageRefresh();
                Assert.Same(browser, control.GetSharedViewsBrowser());
                Assert.True(browser.Visible);
                Assert.Null(ErrorBrowser(control));
                Pump(() => browser.IsPageLoaded);
            }
        }

        [Fact]
        public void ReloadAfterACrossSiteLoadBuildsANewBrowser()
        {
            using (var server = new PanelServer())
            {
                var proxy = new ShareViewProxy(IntPtr.Zero);
                var control = Panel(proxy);
                var browser = control.GetSharedViewsBrowser();
                Pump(() => browser.IsPageLoaded);
                server.Status = 500;
                // Loading another path on the same server, answered with 500, shows the error
                // page; the status goes back to 200 before the reload so the new browser can load.
                browser.Load(server.Address + "elsewhere");
                Pump(() => ErrorBrowser(control) != null);
                server.Status = 200;
                proxy.ReloadSharedViews();
                // After such a load the reload replaces the browser instead of reusing it, and the
                // new one loads exactly the panel address.
                Assert.NotSame(browser, control.GetSharedViewsBrowser());
                Pump(() => control.GetSharedViewsBrowser().IsPageLoaded);
                Assert.Equal(proxy.SharedViewsPanelUri, control.GetSharedViewsBrowser().Address);
            }
        }

        [Fact]
        public void ThemeChangeReloadsThePanelWithTheNewScheme()
        {
            using (var server = new PanelServer())
            {
                var control = Panel(new ShareViewProxy(IntPtr.Zero));
                var browser = control.GetSharedViewsBrowser();
                Pump(() => browser.IsPageLoaded);
                // The scheme in the address changes as soon as the theme is set, before any
                // pumping; finally restores LIGHT because WinFormsTheme.Instance is shared and
                // other tests expect scheme=light.
                try
                {
                    WinFormsTheme.Instance.CurrentTheme = Theme.DARK;
                    Assert.Contains("&scheme=dark-blue&", browser.Address);
                    Pump(() => browser.IsPageLoaded);
                }
                finally { WinFormsTheme.Instance.CurrentTheme = Theme.LIGHT; }
            }
        }
    }
}
