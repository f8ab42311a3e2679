/*
 * Provides the share-view service to the host. It owns the SSO session, the shared-views panel
 * control and at most one upload session at a time. SSOLogin initialises the SSO service with
 * OnLoginStatusChanged as its notifier, then either refreshes the auth data or starts an
 * interactive login. UploadFile creates an UploadSessionData and shows a modal progress dialog.
 * The dialog's worker starts the upload in the panel's browser through script, then polls until
 * the response leaves InProgress. Meanwhile the panel reports back through HostObject into
 * UpdateUploadProgress and UploadCompleted, which write to that same session. The session field is
 * cleared once the dialog closes, so late reports are ignored.
 */
using Autodesk.Connectivity.IDServicesWrapper;
using Autodesk.Connectivity.WebServicesTools;
using Autodesk.DataManagement.Client.Framework.Forms;
using Autodesk.DataManagement.Client.Framework.Forms.SkinUtils;
using CefSharp;
using CefSharp.WinForms;
using Connectivity.Common;
using Connectivity.Common.Vault;
using Connectivity.Common.Vault.Interfaces.ShareView;
using System;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Autodesk.Connectivity.VaultConnect
{
    public class ShareViewProxy : IShareViewProxy
    {
        /// <summary>
        /// Feature id passed to LicenseManager when asking for this service's entitlement.
        /// </summary>
        public static readonly string SharedViews_FeatureId = "svc0000086";
        private EndPointType m_endPointType;
        private EndPointInfo m_epInfo;
        private IDServicesManaged m_sso;
        private AuthData m_authData;

        private SharedViewsActivityControl m_sharedViewsControl;
        private UploadSessionData m_UploadSessionData;

        /// <summary>
        /// Fetches the shared instance on first use and reuses it afterwards.
        /// </summary>
        internal IDServicesManaged GetSsoService()
        {
            if (m_sso == null)
            {
                m_sso = IDServicesManaged.GetInstance();
            }
            return m_sso;
        }




        internal string SharedViewsPanelUri
        {
            get
            {
                // TrimEnd leaves exactly one slash whether or not the configured address ends in
                // one. For example, with UI culture de-DE and a dark theme, the result is the
                // panel base followed by
                // /?lang=de-DE&showCreate=false&uploadFileFromPanel=true&scheme=dark-blue&product=vault&version=2025.
                return $"{m_epInfo.SharedViewsURI.AbsoluteUri.TrimEnd('/')}/" +
                    $"?lang={CultureInfo.CurrentUICulture.Name}" +
                    "&showCreate=false" +
                    "&uploadFileFromPanel=true" +
                    $"&scheme={ColorTheme}" +
                    $"&product=vault" +
                    $"&version=2025";
            }
        }

        internal static string ColorTheme
        {
            get
            {
                // Only Theme.DARK maps to dark-blue; every other theme is sent as light.
                if(WinFormsTheme.Instance.CurrentTheme == Theme.DARK)
                {
                    return "dark-blue";
                }

                return "light";
            }
        }

        /// <summary>
        /// Window handle passed to the SSO service on initialisation. It stays zero until
        /// SetApplicationHandle is called.
        /// </summary>
        private IntPtr m_applicationHandle = IntPtr.Zero;
        public ShareViewProxy()
        {
            // The endpoint type is read once. Both the addresses and the SSO Initialize call use
            // it.
            m_endPointType = EndpointConfiguration.GetEndpointType();
            m_epInfo = new EndPointInfo(m_endPointType);
            m_authData = new AuthData();
        }

        public ShareViewProxy(IntPtr applicationHandle) : this()
        {
            SetApplicationHandle(applicationHandle);
        }

        public bool UseEntitlementCheck
        {
            get
            {
                try
                {
                    var config = ConfigurationManager.AppSettings["UseEntitlementCheck"];
                    // Only the exact value "0" turns the check off. A missing, empty or different
                    // value, or a failure to read configuration, leaves the check on.
                    if (!string.IsNullOrEmpty(config) && config == "0")
                    {
                        return false;
                    }

                    return true;
                }
                catch
                {
                    return true;
                }
            }
        }

        public void SetApplicationHandle(IntPtr applicationHandle)
        {
            m_applicationHandle = applicationHandle;
            // Re-initialises SSO so that the service uses the new handle.
            InitializeSSOService(OnLoginStatusChanged);
        }

        
        /// <summary>
        /// Re-initialises SSO on every call. It returns true when already logged in with a live
        /// token, after refreshing the auth data. Otherwise it returns the result of LogIn, and
        /// OnLoginStatusChanged fills the auth data when the service later notifies.
        /// </summary>
        public bool SSOLogin()
        {
            bool retVal = false;

            InitializeSSOService(OnLoginStatusChanged);
            if (GetSsoService().IsLoggedIn())
            {
                retVal = true;
                if (GetSsoService().IsOAuth2TokenExpired())
                {
                    retVal = SSOServicesLogIn();
                }
                else
                {
                    SetAuthData();
                }
            }
            else
            {
                retVal = SSOServicesLogIn();
            }

            return retVal;
        }

        internal bool SSOServicesLogIn()
        {
            Log("AdSSOServices.LogIn", null);
            return GetSsoService().LogIn();
        }

        internal void Log(string operationName, string msg, bool isError = false)
        {
            // With no OnLog subscriber, the message is dropped.
            OnLog?.Invoke(operationName, msg, isError);
        }
        
        public ServiceEntitlement GetServiceEntitlement()
        {
            Log("LicenseManager.GetServiceEntitlement", null);

            //Check if the user can even sign in.
            if (!SSOLogin())
            {
                return ServiceEntitlement.Unavailable;
            }
            return LicenseManager.Instance.GetServiceEntitlement(SharedViews_FeatureId);
        }

        /// <summary>
        /// Blocks on the modal dialog until the worker's polling loop ends. A failed sign-in
        /// returns Failed/Unknown without a dialog, and a missing file throws FileNotFoundException
        /// from UploadSessionData. The panel must already exist through GetSharedViewsControl. If
        /// it does not, the worker's browser lookup throws and the result comes back Pending.
        /// </summary>
        public IUploadFileResponse UploadFile(string inputFilePath)
        {
            if (!SSOLogin())
            {
                return new UploadFileResponse(StatusCode.Failed, ReasonCode.Unknown);
            }

            m_UploadSessionData = new UploadSessionData(inputFilePath);
            using (CommonProgressDlg progressDlg = new CommonProgressDlg(Resource.ShareViewProgressTitle, string.Format(Resource.ShareViewProcessing, Path.GetFileNameWithoutExtension(inputFilePath)),string.Empty , string.Format(Resource.ShareViewPercentageProcessed, 0), false))
            {
                // Storing the dialog in the session lets UpdateUploadProgress and the worker's
                // cancellation check reach it.
                m_UploadSessionData.m_ProgressReporter = progressDlg;
                progressDlg.Argument = m_UploadSessionData;
                progressDlg.AllowCancel = true;
                progressDlg.DoWork += UploadFileUsingSimpleShareUi;

                progressDlg.ShowDialog();

                // Read after the dialog closes. By then the worker, UploadCompleted or
                // CancelUploadFile has set it.
                UploadFileResponse fileContext = m_UploadSessionData.m_UploadFileResponse;

                //Destroy the session.
                m_UploadSessionData = null;

                return fileContext;
            }
        }
        public UserControl GetSharedViewsControl()
        {
            // Created once and reused, so HostObject and the upload code share the same browser.
            if (m_sharedViewsControl == null)
            {
                m_sharedViewsControl = new SharedViewsActivityControl(this);
            }

            return m_sharedViewsControl;
        }

        public void ReloadSharedViews()
        {
            m_sharedViewsControl?.ReloadSharedViews(false);
        }

        public void DisplayErrorInSharedViewsPanel(SharedViewsErrorType errorType)
        {
            m_sharedViewsControl?.DisplayError(errorType);
        }
        public event EventHandler OnSSOLogin;
        public event LogHandler OnLog;

        /// <summary>
        /// DoWork handler of the progress dialog. Its argument is the session that UploadFile
        /// stored there.
        /// </summary>
        private void UploadFileUsingSimpleShareUi(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            UploadSessionData sessionData = e.Argument as UploadSessionData;

            
            try
            {
                var sharedViewBrowser = m_sharedViewsControl.GetSharedViewsBrowser();
                
                string fileUrl = SharedViewsActivityControl.URL_PREFIX + Uri.EscapeDataString(sessionData.FileName);
                // The address escapes the file name, which the request handler unescapes. File
                // name and address are escaped again because they are embedded in
                // single-quoted script literals; the upload id is a hex GUID and the size a
                // number, so neither needs escaping.
                string uploadFileString = $"startUpload('{sessionData.UploadId}', '{EscapeForScript(sessionData.FileName)}', '{EscapeForScript(sessionData.FileName)}', '{sessionData.FileSize}', '{EscapeForScript(fileUrl)}')";

                // Set to InProgress before the script runs so the loop below waits.
                // UploadCompleted later replaces it with Succeeded or Pending, and either one ends
                // the loop.
                sessionData.m_UploadFileResponse =
                    new UploadFileResponse(StatusCode.InProgress, ReasonCode.Unknown);
                sharedViewBrowser.ExecuteScriptAsync(uploadFileString);
            }
            catch (Exception ex)
            {
                // TaskCanceledException maps to Failed and anything else to Pending. Neither is
                // InProgress, so the loop is skipped.
                sessionData.m_UploadFileResponse = new UploadFileResponse((ex.InnerException ?? ex).GetType());
                Log("UploadFileToSimpleShare", ex.Message, true);
            }

            // Polls every 200 ms. A cancel request sends the cancel script and marks the response
            // Failed, which ends the loop on the next check.
            while (sessionData.m_UploadFileResponse.Status == StatusCode.InProgress)
            {
                if (sessionData.m_ProgressReporter.CancellationPending)
                {
                    CancelUploadFile(sessionData);
                }
                Thread.Sleep(200);
            }
        }

        private static string EscapeForScript(string value)
        {
            // Backslashes are doubled before quotes are escaped, so the backslashes added for
            // quotes are not doubled again. For example, a'b becomes a\'b, and c:\x becomes c:\\x.
            // A null value stays null and interpolates as empty text.
            return value?.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        internal void UpdateUploadProgress(long uploadedBytes, long totalBytes)
        {
            if (m_UploadSessionData == null)
            {
                return;
            }

            // Integer truncation of the ratio, e.g. 512 of 2048 bytes gives 25. A zero total, an
            // empty file, counts as all of it.
            int percentUpload = totalBytes == 0 ? 100 : (int)(((double)uploadedBytes / totalBytes) * 100);

            // Keeps the dialog's title and first two texts and updates only the percentage line.
            m_UploadSessionData.m_ProgressReporter.ReportProgress(percentUpload, m_UploadSessionData.m_ProgressReporter.DialogTitle, m_UploadSessionData.m_ProgressReporter.Text1, m_UploadSessionData.m_ProgressReporter.Text2, string.Format(Resource.ShareViewPercentageProcessed, percentUpload));
        }

        private string ComposeThumbnailUrl(string baseThumbnailUrl, string viewableID)
        {
            // Plain concatenation, so the base must end in a slash, as every address in
            // EndPointInfo's table does.
            return baseThumbnailUrl + viewableID + "/thumbnail";      
        }
        internal void UploadCompleted(SharedViewsActivityControl sharedViewsBrowser, string uploadId, string status, int errorCode, string errorMessage, string viewerLink)
        {
            if (m_UploadSessionData == null)
            {
                return;
            }
            StatusCode uploadStatusCode = StatusCode.Pending;
            if(sharedViewsBrowser != null)
            {
                (m_UploadSessionData.m_ProgressReporter as CommonProgressDlg).AllowCancel = false;
            }
           
            // Only the exact, case-sensitive "SUCCESS" counts as success. Any other status stays
            // Pending, which still ends the polling loop.
            if ("SUCCESS".Equals(status))
            {
                uploadStatusCode = StatusCode.Succeeded;
            }

            // The viewable id is the last path segment of the viewer link, e.g. ".../abc123" gives
            // base + "abc123/thumbnail". Without a link there is no thumbnail.
            string thumbnailUrl = viewerLink == null ? null : ComposeThumbnailUrl(m_epInfo.BaseThumbnailURI.OriginalString, viewerLink.Substring(viewerLink.LastIndexOf('/') + 1));
            // Replacing the response ends the worker's loop. The reason is mapped from errorCode
            // regardless of status.
            m_UploadSessionData.m_UploadFileResponse = new UploadFileResponse(uploadStatusCode, this.ErrorCodeToReasonCode(errorCode), uploadId, thumbnailUrl, viewerLink); 
        }


        /// <summary>
        /// Codes 0 to 7 map in order onto the listed upload reasons, so 5 gives
        /// UploadServiceUnavailable. Any other value, negative ones included, stays Unknown.
        /// </summary>
        internal ReasonCode ErrorCodeToReasonCode(int errorCode)
        {
            ReasonCode reasonCode = ReasonCode.Unknown;
            switch (errorCode)
            {
                case 0:
                    reasonCode = ReasonCode.UploadBadRequest;
                    break;
                case 1:
                    reasonCode = ReasonCode.UploadForbidden;
                    break;
                case 2:
                    reasonCode = ReasonCode.UploadUnsupportedMediaType;
                    break;
                case 3:
                    reasonCode = ReasonCode.UploadInternalServerError;
                    break;
                case 4:
                    reasonCode = ReasonCode.UploadBadGateway;
                    break;
                case 5:
                    reasonCode = ReasonCode.UploadServiceUnavailable;
                    break;
                case 6:
                    reasonCode = ReasonCode.UploadGatewayTimeout;
                    break;
                case 7:
                    reasonCode = ReasonCode.UploadVersionNotsupported;
                    break;
            }

            return reasonCode;
        }


        internal void CancelUploadFile(UploadSessionData sessionData)
        {
            var sharedViewsBrowser = m_sharedViewsControl.GetSharedViewsBrowser();
            // Fills the session's upload id into window.cancelUpload('{0}') so the script stops
            // the matching upload.
            String cancelUploadStr = string.Format(UploadSessionData.CancelUploadFormat, sessionData.UploadId);
            sharedViewsBrowser.ExecuteScriptAsync(cancelUploadStr);

            // Marking Failed is what ends the worker's polling loop. It relies on the worker
            // having set the response before looping.
            sessionData.m_UploadFileResponse.Status = StatusCode.Failed;
        }

        internal void InitializeSSOService(LoginStatusNotifier loginStatusChangedDelegate)
        {
            // The endpoint type goes over as an integer. The delegate receives every login status
            // notification.
            GetSsoService().Initialize((int)m_endPointType, m_applicationHandle, loginStatusChangedDelegate);
        }

        internal string GetOAuth2Token()
        {
            // Returns the cached token. Only SetAuthData and RefreshOAuth2Token update it.
            return m_authData.OAuth2Token;
        }

        internal void RefreshOAuth2Token()
        {
            m_authData.OAuth2Token = GetSsoService().GetOAuth2AccessToken();
        }

        internal void SetAuthData()
        {
            m_authData.OAuth2Token = GetSsoService().GetOAuth2AccessToken();
            // The user name, id and email come from three separate GetUserInfo calls.
            m_authData.User = GetSsoService().GetUserInfo().Name;
            m_authData.ID = GetSsoService().GetUserInfo().Id;
            m_authData.IsLoginValid = GetSsoService().IsLoginValid();
            m_authData.Email = GetSsoService().GetUserInfo().Email;
        }

        internal UploadSessionData GetUploadSessionData()
        {
            return m_UploadSessionData;
        }

        internal void OnLoginStatusChanged(NotifierEventArgs args)
        {
            // Notifications while logged out do nothing. The auth data is refreshed before
            // HostObject answers its callbacks, so they receive the new token, and only then is
            // OnSSOLogin raised.
            if (GetSsoService().IsLoggedIn())
            {
                SetAuthData();
                m_sharedViewsControl?.HostObject?.OnLoginStatusChanged();
                OnSSOLogin?.Invoke(this, EventArgs.Empty);
            }
        }
        /// <summary>
        /// One instance per UploadFile call. UploadFile holds it in m_UploadSessionData and clears
        /// it once the dialog closes.
        /// </summary>
        public class UploadSessionData
        {
            public const string UploadMethodFormat = "startUpload('{0}', '{1}', '{2}', '{3}', '{4}')";
            public const string CancelUploadFormat = "window.cancelUpload('{0}')";

            internal ICommonProgressReporter m_ProgressReporter;
            internal UploadFileResponse m_UploadFileResponse;

            internal UploadSessionData(string inputFilePath)
            {
                if (!File.Exists(inputFilePath))
                {
                    // A missing file stops the upload before any dialog or script runs.
                    throw new FileNotFoundException(inputFilePath);
                }

                // The "N" format gives 32 hex digits without hyphens, so the id is safe inside a
                // quoted script literal.
                UploadId = Guid.NewGuid().ToString("N");
                FileName = Path.GetFileName(inputFilePath);
                FileSize = new FileInfo(inputFilePath).Length;
                FilePath = inputFilePath;
                // Full directory of the input file, resolved against the current directory when
                // the path is relative.
                FilePathRoot = Path.GetDirectoryName(Path.GetFullPath(inputFilePath));
            }

            public string UploadId { get; }
            public string FileName { get; }
            public long FileSize { get; }
            public string FilePath { get; }
            public string FilePathRoot { get; }
        }

        /// <summary>
        /// HttpResponseCode always starts as OK. The id and both addresses are set only by the
        /// five-argument constructor and stay null otherwise.
        /// </summary>
        public class UploadFileResponse : IUploadFileResponse
        {
            System.Net.HttpStatusCode m_httpStatusCode;
            readonly string m_UploadedFileURL;
            readonly string m_UploadedFileID;
            readonly string m_UploadedFileThumbnailURL;

            public UploadFileResponse(StatusCode status, ReasonCode reason, string id, string thumbnailUrl, string url)
            {
                Status = status;
                Reason = reason;
                m_httpStatusCode = HttpStatusCode.OK;
                m_UploadedFileID = id;
                m_UploadedFileThumbnailURL = thumbnailUrl;
                m_UploadedFileURL = url;
            }
            public UploadFileResponse(StatusCode status = StatusCode.Pending, ReasonCode reason = ReasonCode.Unknown)
            {
                Status = status;
                Reason = reason;
                m_httpStatusCode = HttpStatusCode.OK;
            }

            /// <summary>
            /// TaskCanceledException gives Failed and any other exception type gives Pending,
            /// always with reason Unknown.
            /// </summary>
            public UploadFileResponse(Type exceptionType) :
                 this(exceptionType == typeof(TaskCanceledException) ? StatusCode.Failed : StatusCode.Pending,
                     ReasonCode.Unknown)
            {
            }
            public StatusCode Status { get; set; }
            public ReasonCode Reason { get; set; }
            public HttpStatusCode HttpResponseCode { get => m_httpStatusCode; set => m_httpStatusCode = value; }
            public string UploadedFileURL { get => m_UploadedFileURL; }
            public string UploadedFileID { get => m_UploadedFileID; }
            public string UploadedFileThumbnailURL { get => m_UploadedFileThumbnailURL; }
        }
        class ForgeUploadSessionClass
        {
            public string id { get; set; }

            public string fileName { get; set; }

            public int status { get; set; } // A number indicating the file’s current upload state


            public string totalFileSize { get; set; }

            public string uploadedFileSize { get; set; }

            public string uploadedPercent { get; set; }

            public string translatingPercent { get; set; }

            public string viewerId { get; set; }

            public string userId { get; set; }

            public string userEmail { get; set; }

            public string lastModifiedDate { get; set; }

            public string source { get; set; }

            public string ossFileName { get; set; }

            public string accessToken { get; set; }

            public string ossBucket { get; set; }

            public string s3CheckSessionUrl { get; set; }

            public string pollTimeOutInSeconds { get; set; }

            public string pollGiveUpInSeconds { get; set; }

            public string uploadProgressUrl { get; set; }
        }

        class ForgeUploadClass
        {
            public string viewerUrl { get; set; }
        }
    }
}
