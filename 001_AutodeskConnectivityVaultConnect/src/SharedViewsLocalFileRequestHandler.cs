using System;
using CefSharp;
using CefSharp.Handler;
using Connectivity.Common.Vault.Interfaces.ShareView;

namespace Autodesk.Connectivity.VaultConnect
{
	// This class provides the dispatch function to different handlers from Load()
	public class SharedViewsLocalFileRequestHandler : RequestHandler
	{
		private SharedViewsActivityControl m_control;

		public SharedViewsLocalFileRequestHandler(SharedViewsActivityControl control)
		{
			m_control = control;
		}

		// Implement GetResourceRequestHandler to handle shared view file requests within Cef
		protected override IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling)
		{
			try
			{
				// A URL that is not a valid absolute URI throws here and ends up returning null.
				var uri = new Uri(request.Url);

				// Only URLs beginning with URL_PREFIX, in any case, are served from local upload
				// files. Null lets CEF load every other request normally.
				if (uri.AbsoluteUri.StartsWith(SharedViewsActivityControl.URL_PREFIX, StringComparison.OrdinalIgnoreCase))
				{
					return new SharedViewsFileResourceRequestHandler(m_control);
				}
				return null;
			}
			catch
			{
				return null;
			}
		}
	}
}
