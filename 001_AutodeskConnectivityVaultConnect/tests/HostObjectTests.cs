/*
 * Tests the HostObject the panel page calls into, covering sign-in, token refresh, entitlement,
 * help and browser launching. Answers are checked through recorded Callbacks, and panel reloads
 * through the local server's request count. Each test gets a fresh fixture: the constructor logs
 * the SSO singleton out, clears its forced failure, turns the entitlement check on, opens a panel
 * against a PanelServer and pumps until the page has loaded. Reloads counts only requests after
 * that first load, so waiting on Reloads == 1 means exactly one reload.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.Connectivity.IDServicesWrapper;
using CefSharp;
using Connectivity.Common.Vault;
using Xunit;
using static Autodesk.Connectivity.VaultConnect.Tests.Support;

namespace Autodesk.Connectivity.VaultConnect.Tests
{
    public class HostObjectTests : IDisposable
    {
        /// <summary>
        /// A process-wide singleton, so FailLogIn and ExpireToken set on it stay set for every
        /// proxy; that is why both the constructor and Dispose clear FailLogIn.
        /// </summary>
        readonly IDServicesManaged sso = IDServicesManaged.GetInstance();
        readonly PanelServer server = new PanelServer();
        readonly ShareViewProxy proxy;
        readonly SharedViewsActivityControl control;
        readonly int firstLoad;

        public HostObjectTests()
        {
            sso.LogOut();
            sso.FailLogIn = false;
            SetSetting("UseEntitlementCheck", "1");
            proxy = new ShareViewProxy(IntPtr.Zero);
            control = Panel(proxy);
            Pump(() => control.GetSharedViewsBrowser().IsPageLoaded);
            firstLoad = server.Requests;
        }

        /// <summary>Loads of the panel since the first, as the panel's server saw them.</summary>
        int Reloads => server.Requests - firstLoad;

        public void Dispose() { sso.FailLogIn = false; server.Dispose(); DisposePanels(); }

        /// <summary>
        /// A first SignIn logs in, raising OnSSOLogin once, and answers with the current token; a
        /// second while signed in answers at once with the same arguments and no new login.
        /// </summary>
        [Fact]
        public void SignInAnswersAfterSigningInThenAtOnce()
        {
            int logins = 0;
            proxy.OnSSOLogin += (s, e) => logins++;
            var first = new Callback();
            control.HostObject.SignIn(first);
            Assert.Equal(1, logins);
            Assert.Equal(sso.GetOAuth2AccessToken(), first.Calls.Single()[0]);
            var second = new Callback();
            control.HostObject.SignIn(second);
            Assert.Equal(1, logins);
            Assert.Equal(first.Calls[0], second.Calls.Single());
            var loggedIn = new Callback();
            control.HostObject.GetIsLoggedIn(loggedIn);
            Assert.Equal(true, loggedIn.Calls.Single()[0]);
        }

        /// <summary>
        /// Once the token has expired, a token request signs in again and answers with the fresh
        /// token, not the old one.
        /// </summary>
        [Fact]
        public void ExpiredTokenSignsInAgainAndAFailedSignInReloadsThePanel()
        {
            Assert.True(proxy.SSOLogin());
            var old = sso.GetOAuth2AccessToken();
            sso.ExpireToken();
            var refreshed = new Callback();
            control.HostObject.GetOAuth2Token(refreshed);
            Assert.NotEqual(old, refreshed.Calls.Single()[0]);
            Assert.Equal(sso.GetOAuth2AccessToken(), refreshed.Calls[0][0]);

            // With the token expired and sign-in failing, the request is never answered; instead
            // the panel is reloaded once, seen as one more request at the server.
            sso.ExpireToken();
            sso.FailLogIn = true;
            var unanswered = new Callback();
            control.HostObject.GetOAuth2Token(unanswered);
            Pump(() => Reloads == 1);
            Assert.Empty(unanswered.Calls);
        }

        /// <summary>
        /// Both calls wait while sign-in fails. The first successful LogIn answers only the token
        /// request, the second answers the sign-in, and neither callback is called again.
        /// </summary>
        [Fact]
        public void TokenRefreshIsAnsweredBeforeTheSignInCallbackAndOnlyOnce()
        {
            sso.FailLogIn = true;
            var signIn = new Callback();
            var refresh = new Callback();
            control.HostObject.SignIn(signIn);
            control.HostObject.GetOAuth2Token(refresh);
            sso.FailLogIn = false;
            sso.LogIn();
            Assert.Single(refresh.Calls);
            Assert.Empty(signIn.Calls);
            sso.LogIn();
            Assert.Single(refresh.Calls);
            Assert.Single(signIn.Calls);
        }

        /// <summary>
        /// With the check on, the answer is the NonSubscriber value as an int and the license
        /// lookup is logged by its operation name; with the setting at "0" the answer is a plain 0.
        /// </summary>
        [Fact]
        public void EntitlementIsNoSubscriptionWithOrWithoutTheCheck()
        {
            var log = new System.Collections.Generic.List<string>();
            proxy.OnLog += (op, msg, err) => log.Add(op);
            var on = new Callback();
            control.HostObject.GetIsEntitled(on);
            Assert.Equal((int)EntitlementStatus.NonSubscriber, on.Calls.Single()[0]);
            Assert.Contains("LicenseManager.GetServiceEntitlement", log);

            SetSetting("UseEntitlementCheck", "0");
            var off = new Callback();
            control.HostObject.GetIsEntitled(off);
            Assert.Equal(0, off.Calls.Single()[0]);
        }

        [Fact]
        public void EntitlementReloadsThePanelWhenSignInFails()
        {
            sso.FailLogIn = true;
            var cb = new Callback();
            control.HostObject.GetIsEntitled(cb);
            Pump(() => Reloads == 1);
            Assert.Empty(cb.Calls);
        }

        /// <summary>
        /// Only the exact string "0" turns the check off; "false" and a missing key both leave it
        /// on.
        /// </summary>
        [Fact]
        public void OnlyTheSettingZeroTurnsTheEntitlementCheckOff()
        {
            SetSetting("UseEntitlementCheck", "0");
            Assert.False(proxy.UseEntitlementCheck);
            SetSetting("UseEntitlementCheck", "false");
            Assert.True(proxy.UseEntitlementCheck);
            SetSetting("UseEntitlementCheck", null);
            Assert.True(proxy.UseEntitlementCheck);
        }

        /// <summary>
        /// After sign-in and an entitlement query that reports no subscription, help opens the
        /// topic asserted below.
        /// </summary>
        [Fact]
        public void HelpWithoutEntitlementShowsTheAboutTopic()
        {
            proxy.SSOLogin();
            control.HostObject.GetIsEntitled(new Callback());
            control.HostObject.LaunchHelp();
            Assert.Equal("ABOUTDESIGNSHARE", HelpManager.Instance.LastTopic);
        }

        /// <summary>
        /// Console.Error is swapped for a StringWriter and restored in finally even if a call
        /// throws; the test passes only if neither the ftp address nor the relative path writes
        /// anything there.
        /// </summary>
        [Fact]
        public void LaunchBrowserIgnoresAddressesThatAreNotAbsoluteHttp()
        {
            var errors = new StringWriter();
            var saved = Console.Error;
            Console.SetError(errors);
            try
            {
                control.HostObject.LaunchBrowser("ftp://127.0.0.1/file", false);
                control.HostObject.LaunchBrowser("help/page.html", false);
            }
            finally { Console.SetError(saved); }
            Assert.Equal("", errors.ToString());
        }
    }
}
