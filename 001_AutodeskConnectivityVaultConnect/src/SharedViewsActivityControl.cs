/*
 * Hosts a CefSharp browser that shows the shared views panel and switches to a second browser with
 * the local error page when a main-frame load fails or returns a non-2xx status. ReloadSharedViews
 * switches back. It rebuilds the panel browser if its main frame ever finished loading at another
 * path or query. Handlers called from CefSharp threads re-enter through Invoke. Both browsers
 * share one HostObject and one request-handler setup, which serves URL_PREFIX requests from local
 * files.
 */
using System;
using System.Windows.Forms;
using Autodesk.DataManagement.Client.Framework.Forms;
using CefSharp;
using CefSharp.WinForms;
using Connectivity.Common.Utils;
using Connectivity.Common.Vault;
using Connectivity.Common.Vault.Interfaces.ShareView;

namespace Autodesk.Connectivity.VaultConnect
{
	public partial class SharedViewsActivityControl : UserControl
	{
		private ShareViewProxy m_proxy;
		private HostObject m_hostObject;
		private ChromiumWebBrowser m_sharedViewsBrowser;
		/// <summary>
		/// Created on the first error, then only hidden, shown and reloaded.
		/// </summary>
		private ChromiumWebBrowser m_errorBrowser;
		/// <summary>
		/// Set when the main frame finishes loading at a path and query other than the panel URI's. Once
		/// set, recovering from the error page rebuilds the browser instead of just showing the old
		/// one again.
		/// </summary>
		private bool m_crossSiteHappened;

		/// <summary>
		/// SharedViewsLocalFileRequestHandler matches absolute URIs against this prefix and routes
		/// them to SharedViewsFileResourceRequestHandler, which maps the rest of the path to a
		/// local file.
		/// </summary>
		public const string URL_PREFIX = "https://sharedview/";

		/// <summary>
		/// Every theme change reloads the panel from its URI through ReloadSharedViews(true), until
		/// the control is disposed.
		/// </summary>
		public SharedViewsActivityControl(ShareViewProxy proxy)
		{
			// Must be set before InitSharedViewsBrowser, which reads SharedViewsPanelUri and logs
			// through the proxy.
			m_proxy = proxy;
			InitializeComponent();
			InitSharedViewsBrowser();
			// Unsubscribed in Dispose.
			Autodesk.DataManagement.Client.Framework.Forms.SkinUtils.WinFormsTheme.Instance.OnApplyTheme += OnApplyTheme;
		}

		private void OnApplyTheme(object sender, EventArgs e)
		{
			ReloadSharedViews(true);
		}

		internal HostObject HostObject
		{
			get { return m_hostObject; }
		}

		public void InitSharedViewsBrowser()
		{
			try
			{
				CefUtil.CefInitialize();
				// A fresh browser starts at the panel URI, so the cross-site flag is cleared.
				m_crossSiteHappened = false;
				m_sharedViewsBrowser = CreateBrowser(m_proxy.SharedViewsPanelUri, true);
				m_proxy.Log("LoadActivityPanel", null, false);
			}
			catch (Exception ex)
			{
				Library.ShowError(ex);
			}
		}

		public ChromiumWebBrowser GetSharedViewsBrowser()
		{
			return m_sharedViewsBrowser;
		}

		public void InitErrorBrowser(string url)
		{
			try
			{
				CefUtil.CefInitialize();
				m_errorBrowser = CreateBrowser(url, false);
			}
			catch (Exception ex)
			{
				Library.ShowError(ex);
			}
		}

		private ChromiumWebBrowser CreateBrowser(string url, bool handleLoadEvent)
		{
			// Created empty and loaded only after the handlers are attached, so events from the
			// first load are not missed.
			var browser = new ChromiumWebBrowser(string.Empty);
			browser.DragHandler = new SharedViewsDragDropHandler();
			browser.RequestHandler = new SharedViewsLocalFileRequestHandler(this);

			// Only the panel browser reports load failures, so a failing error page never triggers
			// another error page.
			if (handleLoadEvent)
			{
				browser.LoadError += Browser_LoadError;
				browser.FrameLoadEnd += Browser_FrameLoadEnd;
			}

			browser.Load(url);

			// One HostObject is created and registered in both browsers.
			if (m_hostObject == null)
			{
				m_hostObject = new HostObject(m_proxy, this);
			}

			// Legacy binding exposes HostObject to page scripts without a bind call from the page.
			browser.JavascriptObjectRepository.Settings.LegacyBindingEnabled = true;
			browser.JavascriptObjectRepository.Register("HostObject", m_hostObject, isAsync: true, options: null);

			Controls.Add(browser);
			browser.Dock = DockStyle.Fill;
			return browser;
		}

		private void Browser_FrameLoadEnd(object sender, FrameLoadEndEventArgs frameLoadEndArgs)
		{
			// CefSharp raises this on a non-UI thread; Invoke re-enters on the UI thread before
			// any control is touched.
			if (InvokeRequired)
			{
				Invoke(new EventHandler<FrameLoadEndEventArgs>(Browser_FrameLoadEnd), sender, frameLoadEndArgs);
				return;
			}

			// Only the panel page itself counts; frames embedded in it load other addresses.
			if (!frameLoadEndArgs.Frame.IsMain)
			{
				return;
			}

			if (!IsTargetPanelUrl(frameLoadEndArgs.Url))
			{
				m_crossSiteHappened = true;
			}

			// Example: 504 gives TimeOut; 404 gives ServiceNotAvailable, or InternetDisconnected
			// when no internet is detected.
			if (frameLoadEndArgs.HttpStatusCode < 200 || frameLoadEndArgs.HttpStatusCode > 299)
			{
				var errorType = SharedViewsErrorType.ServiceNotAvailable;
				switch (frameLoadEndArgs.HttpStatusCode)
				{
					case 504:
					case 522:
					case 524:
					case 599:
						errorType = SharedViewsErrorType.TimeOut;
						break;
					default:
						if (!new NetworkConnectivity().IsInternetAvailable)
						{
							errorType = SharedViewsErrorType.InternetDisconnected;
						}
						break;
				}
				DisplayError(errorType);
			}
		}

		private void Browser_LoadError(object sender, LoadErrorEventArgs e)
		{
			if (InvokeRequired)
			{
				Invoke(new EventHandler<LoadErrorEventArgs>(Browser_LoadError), sender, e);
				return;
			}

			if (!e.Frame.IsMain)
			{
				return;
			}

			try
			{
				var errorType = SharedViewsErrorType.ServiceNotAvailable;
				// Any code that is not listed keeps ServiceNotAvailable.
				switch (e.ErrorCode)
				{
					case CefErrorCode.Aborted:
						// A cancelled load is not an error.
						return;
					case CefErrorCode.InternetDisconnected:
					case CefErrorCode.NameNotResolved:
						errorType = SharedViewsErrorType.InternetDisconnected;
						break;
					case CefErrorCode.TimedOut:
					case CefErrorCode.ConnectionTimedOut:
					case CefErrorCode.CacheLockTimeout:
					case CefErrorCode.DnsTimedOut:
						errorType = SharedViewsErrorType.TimeOut;
						break;
				}

				m_proxy.Log("LoadActivityPanel", errorType.ToString(), true);
				DisplayError(errorType);
			}
			catch (Exception ex)
			{
				Library.ShowError(ex);
			}
		}

		public void ReloadSharedViews(bool updateTheme = false)
		{
			if (InvokeRequired)
			{
				Invoke(new Action<bool>(ReloadSharedViews), updateTheme);
				return;
			}

			try
			{
				// Only applies while the error page is showing. After a cross-site load the old
				// browser is removed and disposed, and a new one is loaded at the panel URI.
				if (Visible && !m_sharedViewsBrowser.Visible && m_errorBrowser != null)
				{
					m_errorBrowser.Visible = false;
					if (m_crossSiteHappened)
					{
						Controls.Remove(m_sharedViewsBrowser);
						m_sharedViewsBrowser.Dispose();
						InitSharedViewsBrowser();
					}
					else
					{
						m_sharedViewsBrowser.Visible = true;
					}
				}

				// A just-rebuilt browser is not yet initialized, so this is skipped; its
				// CreateBrowser call already loaded the panel URI.
				if (m_sharedViewsBrowser.IsBrowserInitialized)
				{
					// Load returns to the panel URI, while Reload repeats whatever page is
					// current.
					if (updateTheme)
					{
						m_sharedViewsBrowser.Load(m_proxy.SharedViewsPanelUri);
					}
					else
					{
						m_sharedViewsBrowser.Reload();
					}
				}
			}
			catch (Exception ex)
			{
				Library.ShowError(ex);
			}
		}

		public void DisplayError(SharedViewsErrorType errorType)
		{
			if (InvokeRequired)
			{
				Invoke(new DisplayErrorDelegate(DisplayError), errorType);
				return;
			}

			try
			{
				// Hiding the panel first leaves only the error browser visible in the docked area.
				m_sharedViewsBrowser.Visible = false;
				var errorPageUrl = HtmlErrorPageHelper.Instance.BuildErrorPageUrl(errorType);
				if (m_errorBrowser == null)
				{
					InitErrorBrowser(errorPageUrl);
				}
				else
				{
					m_errorBrowser.Visible = true;
					m_errorBrowser.Load(errorPageUrl);
				}
			}
			catch (Exception ex)
			{
				Library.ShowError(ex);
			}
		}

		private bool IsTargetPanelUrl(string url)
		{
			var panelUri = new Uri(m_proxy.SharedViewsPanelUri);
			var loadedUri = new Uri(url);
			return panelUri.PathAndQuery.Equals(loadedUri.PathAndQuery, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// The request handlers use this to reach the upload session data.
		/// </summary>
		public IShareViewProxy GetProxy()
		{
			return m_proxy;
		}
	}
}
