/*
 * Serves the shared-views panel's script, which passes IJavascriptCallback functions to receive
 * results. Most methods first move themselves onto the host control's UI thread with
 * InvokeRequired/Invoke. They then ask ShareViewProxy's SSO service or license state, and answer
 * through the callback. State is shared across calls. A pending refresh or sign-in callback waits
 * until the proxy's login notifier reaches OnLoginStatusChanged. The entitlement status cached by
 * GetIsEntitled is read later by LaunchHelp. Upload progress and completion reports are passed
 * straight to the proxy's current upload session.
 */
using Autodesk.Connectivity.WebServicesTools;
using Autodesk.DataManagement.Client.Framework.Forms;
using CefSharp;
using Connectivity.Common;
using Connectivity.Common.Vault;
using Connectivity.Common.Vault.Interfaces.ShareView;
using System;
using System.Diagnostics;

namespace Autodesk.Connectivity.VaultConnect
{
    public class HostObject
    {
        private ShareViewProxy m_proxy;
        /// <summary>
        /// Set by every SignIn call and never cleared. OnLoginStatusChanged falls back to it on
        /// each later login notification when no refresh callback is waiting.
        /// </summary>
        private IJavascriptCallback m_signinCallback;
        /// <summary>
        /// Set only when GetOAuth2Token has to wait for a login. OnLoginStatusChanged answers it
        /// once, ahead of the sign-in callback, and then clears it.
        /// </summary>
        private IJavascriptCallback m_refreshCallback;
        /// <summary>
        /// Result of the last successful GetIsEntitled. It keeps its default value until that call
        /// completes, and LaunchHelp reads it.
        /// </summary>
        private EntitlementStatus m_entitlementStatus;
        private SharedViewsActivityControl m_hostControl;

        public HostObject(ShareViewProxy proxy, SharedViewsActivityControl host)
        {
            m_proxy = proxy;
            m_hostControl = host;
        }

        /// <summary>
        /// Delegate types like this one let a method call itself again on the control's UI thread
        /// when it was reached from another thread.
        /// </summary>
        delegate void refreshDelegate(IJavascriptCallback callback);
        public void GetOAuth2Token(IJavascriptCallback callback)
        {
            // Invoke waits for the UI-thread call to finish. The return then keeps the body from
            // running a second time on the calling thread.
            if (m_hostControl.InvokeRequired)
            {
                m_hostControl.Invoke(new refreshDelegate(GetOAuth2Token), callback);
                return;
            }

            try
            {
                // If the user is not logged in or the token has expired, the callback is parked
                // for OnLoginStatusChanged. If LogIn reports failure, the panel reloads, and the
                // parked callback stays until some later notification.
                if (!m_proxy.GetSsoService().IsLoggedIn() || m_proxy.GetSsoService().IsOAuth2TokenExpired())
                {
                    m_refreshCallback = callback;
                    if (!m_proxy.SSOServicesLogIn())
                    {
                        m_hostControl.ReloadSharedViews(false);
                    }
                    return;
                }
                // With a live session, the token is fetched fresh before answering rather than
                // returning the cached copy.
                m_proxy.RefreshOAuth2Token();
                callback.ExecuteAsync(m_proxy.GetOAuth2Token());
            }
            catch (Exception ex)
            {
                // On any exception the error is shown and the callback is never invoked.
                Library.ShowError(ex);
            }
        }

        public void ErrorPageRefresh()
        {
            m_hostControl.ReloadSharedViews(false);
        }
        public void GetIsLoggedIn(IJavascriptCallback callback)
        {
            try
            {
                // Unlike its neighbours, this method runs on whatever thread the script call
                // arrives on.
                callback.ExecuteAsync( m_proxy.GetSsoService().IsLoggedIn());
            }
            catch (Exception ex)
            {
                Library.ShowError(ex);
            }
        }

        delegate void getIsEntitledDelegate(IJavascriptCallback callback);
        /// <summary>
        /// Unavailable and error entitlements reload or show an error and never invoke the
        /// callback; only Entitled, NotAssignedAccess or NonSubscriber are returned to script, as
        /// integers.
        /// </summary>
        public void GetIsEntitled(IJavascriptCallback callback)
        {
            if (m_hostControl.InvokeRequired)
            {
                m_hostControl.Invoke(new getIsEntitledDelegate(GetIsEntitled), callback);
                return;
            }
            try
            {
                if (m_proxy.UseEntitlementCheck)
                {
                    switch (m_proxy.GetServiceEntitlement())
                    {
                        case ServiceEntitlement.Enabled:
                            m_entitlementStatus = EntitlementStatus.Entitled;
                            break;
                        case ServiceEntitlement.OutOfTrial:
                            // Out of trial means NotAssignedAccess for a subscriber and NonSubscriber
                            // otherwise.
                            m_entitlementStatus = LicenseManager.Instance.IsSubscriber() ? EntitlementStatus.NotAssignedAccess : EntitlementStatus.NonSubscriber;
                            break;
                        // GetServiceEntitlement also returns Unavailable when SSOLogin fails, so a
                        // failed sign-in reloads the panel here.
                        case ServiceEntitlement.Unavailable:
                            m_hostControl.ReloadSharedViews(false);
                            return;
                        case ServiceEntitlement.NoNetwork:
                            m_hostControl.DisplayError(SharedViewsErrorType.NetworkNotAvailable);
                            return;
                        case ServiceEntitlement.UploadNotAvailable:
                            m_hostControl.DisplayError(SharedViewsErrorType.UnknownError);
                            return;
                        case ServiceEntitlement.DownloadNotAvailable:
                            m_hostControl.DisplayError(SharedViewsErrorType.UnknownError);
                            return;

                    }
                }
                else
                {
                    // With the check switched off through the UseEntitlementCheck setting,
                    // subscribers count as entitled and no sign-in is attempted.
                    m_entitlementStatus = LicenseManager.Instance.IsSubscriber() ? EntitlementStatus.Entitled : EntitlementStatus.NonSubscriber;
                }

                // Any entitlement value the switch does not list leaves the previous status in
                // place, and that status is sent. The script receives the enum's integer value, so
                // its numbering matters to the script side.
                callback.ExecuteAsync((int)m_entitlementStatus);
            }
            catch (Exception ex)
            {
                Library.ShowError(ex);
            }
        }

        /// <summary>
        /// ShareViewProxy calls this after SetAuthData, so GetOAuth2Token already returns the new
        /// token.
        /// </summary>
        public void OnLoginStatusChanged()
        {
            try
            {
                if (m_refreshCallback != null)
                {
                    m_refreshCallback.ExecuteAsync(m_proxy.GetOAuth2Token());
                }
                else
                {
                    m_signinCallback?.ExecuteAsync(m_proxy.GetOAuth2Token());
                }
                m_refreshCallback = null;
            }
            catch (Exception ex)
            {
                Library.ShowError(ex);
            }
        }

        delegate void signInDelegate(IJavascriptCallback callback);
        public void SignIn(IJavascriptCallback callback)
        {
            if (m_hostControl.InvokeRequired)
            {
                m_hostControl.Invoke(new signInDelegate(SignIn), callback);
                return;
            }
            try
            {
                // The callback is stored before the check below. If a login has to start,
                // OnLoginStatusChanged can then answer it.
                m_signinCallback = callback;
                if (m_proxy.GetSsoService().IsLoggedIn() && !m_proxy.GetSsoService().IsOAuth2TokenExpired())
                {
                    // Refreshes the token and user fields before answering, so the reply carries a
                    // current token.
                    m_proxy.SetAuthData();
                    m_signinCallback.ExecuteAsync(m_proxy.GetOAuth2Token());
                }
                else
                {
                    // The LogIn result is ignored. The callback is answered only when the login
                    // notifier fires.
                    m_proxy.SSOServicesLogIn();
                }
            }
            catch (Exception ex)
            {
                Library.ShowError(ex);
            }
        }
        delegate void startCollaborationDelegate(IJavascriptCallback callback);
        public void StartCollaboration(IJavascriptCallback startCollaborationCallback)
        {
            if (m_hostControl.InvokeRequired)
            {
                m_hostControl.Invoke(new startCollaborationDelegate(StartCollaboration), startCollaborationCallback);
                return;
            }
        }

        /// <summary>
        /// uploadId is not checked. Progress goes to whichever upload session the proxy holds, and
        /// is dropped if there is none.
        /// </summary>
        public void UpdateUploadProgress(string uploadId, long uploadedBytes, long totalBytes)
        {
            m_proxy.UpdateUploadProgress(uploadedBytes, totalBytes);
        }

        public void UploadCompleted(string uploadId, string status, int errorCode, string errorMessage, string viewerLink)
        {
            m_proxy.UploadCompleted(m_hostControl, uploadId, status, errorCode, errorMessage, viewerLink);
        }

        delegate void launchBrowserDelegate(string url, bool sign);
        public void LaunchBrowser(string url, bool sign)
        {
            if (m_hostControl.InvokeRequired)
            {
                m_hostControl.Invoke(new launchBrowserDelegate(LaunchBrowser), url, sign);
                return;
            }
            try
            {
                // Only absolute http or https addresses are opened. Other schemes, relative
                // strings and unparsable input return without any message.
                if (!Uri.TryCreate(url, UriKind.Absolute, out Uri uri) ||
                    (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
                {
                    return;
                }
                Process.Start(url);
            }
            catch (Exception ex)
            {
                Library.ShowError(ex);
            }
        }
        delegate void launchHelpDelegate();
        public void LaunchHelp()
        {
            if (m_hostControl.InvokeRequired)
            {
                m_hostControl.Invoke(new launchHelpDelegate(LaunchHelp));
                return;
            }
            try
            {
                // Signed-in users with an Entitled status get the share panel topic. Everyone else
                // gets the about topic, including users for whom GetIsEntitled has not yet run.
                string subject = (m_proxy.GetSsoService().IsLoggedIn() && m_entitlementStatus == EntitlementStatus.Entitled) ?
                    "SHAREPANEL" : "ABOUTDESIGNSHARE";
                HelpManager.Instance.RedirectHelp(subject, string.Empty);

            }
            catch (Exception ex)
            {
                Library.ShowError(ex);
            }
        }
    }
}
