// Stand-in for the data-management client's libraries (endpoint configuration, sign-in service,
// forms, theme, licensing, help, network and browser set-up) as the panel component calls them.
// Sign-in, licensing and help are plain stand-ins, not the real services.
using System;
using System.ComponentModel;
using System.Configuration;
using System.Linq;
using System.Net.NetworkInformation;
using System.Windows.Forms;

namespace Autodesk.Connectivity.WebServicesTools
{
    public enum EndPointType { Production, Staging, Development }

    public static class EndpointConfiguration
    {
        /// <summary>The EndPointType setting, Production when it is missing.</summary>
        public static EndPointType GetEndpointType() =>
            (EndPointType)Enum.Parse(typeof(EndPointType), ConfigurationManager.AppSettings["EndPointType"] ?? nameof(EndPointType.Production), true);
    }
}

namespace Autodesk.Connectivity.IDServicesWrapper
{
    public class NotifierEventArgs : EventArgs { public bool IsLoggedIn { get; internal set; } }
    public delegate void LoginStatusNotifier(NotifierEventArgs args);
    public class UserInfo { public string Name { get; internal set; } public string Id { get; internal set; } public string Email { get; internal set; } }

    /// <summary>Plain sign-in: signs in as the machine's user with a fresh token and tells the login notifier.</summary>
    public class IDServicesManaged
    {
        static readonly IDServicesManaged instance = new IDServicesManaged();
        LoginStatusNotifier notifier;
        string token;
        bool loggedIn, expired;
        public static IDServicesManaged GetInstance() => instance;
        /// <summary>Set by a test: the next sign-ins fail.</summary>
        public bool FailLogIn { get; set; }

        public void Initialize(int endPointType, IntPtr applicationHandle, LoginStatusNotifier loginStatusNotifier) => notifier = loginStatusNotifier;
        public bool IsLoggedIn() => loggedIn;
        public bool IsOAuth2TokenExpired() => expired;
        public bool IsLoginValid() => loggedIn && !expired;
        public string GetOAuth2AccessToken() => loggedIn ? token : string.Empty;
        public UserInfo GetUserInfo() => new UserInfo { Name = Environment.UserName, Id = Environment.UserName.ToLowerInvariant(), Email = Environment.UserName + "@" + Environment.MachineName };

        public bool LogIn()
        {
            if (FailLogIn) return false;
            loggedIn = true; expired = false; token = Guid.NewGuid().ToString("N");
            notifier?.Invoke(new NotifierEventArgs { IsLoggedIn = true });
            return true;
        }

        /// <summary>Called by a test: the token runs out.</summary>
        public void ExpireToken() => expired = true;
        /// <summary>Called by a test: the user signs out.</summary>
        public void LogOut() { loggedIn = false; token = null; }
    }
}

namespace Autodesk.DataManagement.Client.Framework.Forms
{
    public static class Library
    {
        /// <summary>Reports the error on standard error.</summary>
        public static void ShowError(Exception ex, string title = null) => Console.Error.WriteLine((title ?? "Error") + ": " + ex);
    }

    public interface ICommonProgressReporter
    {
        bool CancellationPending { get; }
        string DialogTitle { get; }
        string Text1 { get; }
        string Text2 { get; }
        void ReportProgress(int percent, string dialogTitle, string text1, string text2, string text3);
    }

    /// <summary>A modal progress dialog that runs DoWork with Argument on a background worker and closes when it ends.</summary>
    public class CommonProgressDlg : Form, ICommonProgressReporter
    {
        readonly Label text1 = new Label { Dock = DockStyle.Top, Height = 24 }, text2 = new Label { Dock = DockStyle.Top, Height = 24 }, text3 = new Label { Dock = DockStyle.Top, Height = 24 };
        readonly ProgressBar bar = new ProgressBar { Dock = DockStyle.Top, Height = 20 };
        readonly Button cancel = new Button { Text = "Cancel", Dock = DockStyle.Bottom };
        readonly BackgroundWorker worker = new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true };
        bool allowCancel;

        public CommonProgressDlg(string dialogTitle, string text1, string text2, string text3, bool marquee)
        {
            Text = dialogTitle; this.text1.Text = text1; this.text2.Text = text2; this.text3.Text = text3;
            Size = new System.Drawing.Size(420, 190);
            StartPosition = FormStartPosition.CenterScreen;
            bar.Style = marquee ? ProgressBarStyle.Marquee : ProgressBarStyle.Continuous;
            Controls.Add(cancel); Controls.Add(bar); Controls.Add(this.text3); Controls.Add(this.text2); Controls.Add(this.text1);
            cancel.Visible = false;
            cancel.Click += (s, e) => worker.CancelAsync();
            worker.DoWork += (s, e) => DoWork?.Invoke(this, e);
            worker.RunWorkerCompleted += (s, e) => Close();
            Shown += (s, e) => { Opened?.Invoke(this, e); worker.RunWorkerAsync(Argument); };
        }

        /// <summary>Raised when a dialog shows, before its work starts: lets a test watch it.</summary>
        public static event EventHandler Opened;
        public event DoWorkEventHandler DoWork;
        public object Argument { get; set; }
        public bool CancellationPending => worker.CancellationPending;
        public string DialogTitle => Text;
        public string Text1 => text1.Text;
        public string Text2 => text2.Text;
        public int Percent => bar.Value;

        public bool AllowCancel
        {
            get => allowCancel;
            set { allowCancel = value; OnUi(() => cancel.Visible = value); }
        }

        public void ReportProgress(int percent, string dialogTitle, string text1, string text2, string text3) => OnUi(() =>
        {
            bar.Value = Math.Max(0, Math.Min(100, percent));
            Text = dialogTitle; this.text1.Text = text1; this.text2.Text = text2; this.text3.Text = text3;
        });

        /// <summary>What the Cancel button does.</summary>
        public void PressCancel() => OnUi(() => cancel.PerformClick());

        void OnUi(Action a) { if (InvokeRequired) BeginInvoke(a); else a(); }
    }
}

namespace Autodesk.DataManagement.Client.Framework.Forms.SkinUtils
{
    public enum Theme { LIGHT, DARK }

    public class WinFormsTheme
    {
        public static WinFormsTheme Instance { get; } = new WinFormsTheme();
        Theme theme = Theme.LIGHT;
        public event EventHandler OnApplyTheme;
        /// <summary>Setting another theme applies it and raises OnApplyTheme.</summary>
        public Theme CurrentTheme
        {
            get => theme;
            set { if (theme == value) return; theme = value; OnApplyTheme?.Invoke(this, EventArgs.Empty); }
        }
    }
}

namespace Connectivity.Common.Utils
{
    public static class CefUtil
    {
        public static void CefInitialize() { if (!CefSharp.Cef.IsInitialized) CefSharp.Cef.Initialize(new CefSharp.CefSettings()); }
    }

    public class NetworkConnectivity
    {
        /// <summary>True when a network interface other than loopback is up.</summary>
        public bool IsInternetAvailable => NetworkInterface.GetAllNetworkInterfaces()
            .Any(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback);
    }
}

namespace Connectivity.Common.Vault
{
    using Connectivity.Common.Vault.Interfaces.ShareView;

    /// <summary>Licence stand-in: always refuses. The feature is out of trial and the user is no subscriber.</summary>
    public class LicenseManager
    {
        public static LicenseManager Instance { get; } = new LicenseManager();
        public ServiceEntitlement GetServiceEntitlement(string featureId) => ServiceEntitlement.OutOfTrial;
        public bool IsSubscriber() => false;
    }

    /// <summary>Help stand-in: reports the topic asked for.</summary>
    public class HelpManager
    {
        public static HelpManager Instance { get; } = new HelpManager();
        public string LastTopic { get; private set; }
        public void RedirectHelp(string topic, string context)
        {
            LastTopic = topic;
            Console.WriteLine("Help topic: " + topic);
        }
    }
}

namespace Connectivity.Common.Vault.Interfaces.ShareView
{
    public enum ServiceEntitlement { Enabled, OutOfTrial, Unavailable, NoNetwork, UploadNotAvailable, DownloadNotAvailable }
    public enum SharedViewsErrorType { InternetDisconnected, TimeOut, ServiceNotAvailable, UnknownError, NetworkNotAvailable }
    public enum StatusCode { Pending, InProgress, Succeeded, Failed }
    public enum ReasonCode
    {
        Unknown, UploadBadRequest, UploadForbidden, UploadUnsupportedMediaType, UploadInternalServerError, UploadBadGateway,
        UploadServiceUnavailable, UploadGatewayTimeout, UploadVersionNotsupported
    }
    public delegate void LogHandler(string operationName, string message, bool isError);

    public interface IUploadFileResponse
    {
        StatusCode Status { get; set; }
        ReasonCode Reason { get; set; }
        System.Net.HttpStatusCode HttpResponseCode { get; set; }
        string UploadedFileURL { get; }
        string UploadedFileID { get; }
        string UploadedFileThumbnailURL { get; }
    }

    /// <summary>What the client calls on the shared-views component.</summary>
    public interface IShareViewProxy
    {
        UserControl GetSharedViewsControl();
        void ReloadSharedViews();
        void DisplayErrorInSharedViewsPanel(SharedViewsErrorType errorType);
        IUploadFileResponse UploadFile(string inputFilePath);
        bool SSOLogin();
        void SetApplicationHandle(IntPtr applicationHandle);
        ServiceEntitlement GetServiceEntitlement();
        event EventHandler OnSSOLogin;
        event LogHandler OnLog;
    }
}
