/*
 * Builds the file URL of a local HTML error page for a given error type. One shared instance
 * resolves the page path once and keeps a fixed table from error type to the key passed in the
 * query string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using Connectivity.Common.Vault.Interfaces.ShareView;

namespace Autodesk.Connectivity.VaultConnect
{
	/// <summary>
	/// Matches DisplayError's signature, so DisplayError can re-invoke itself on the UI thread.
	/// </summary>
	public delegate void DisplayErrorDelegate(SharedViewsErrorType errorType);

	internal class HtmlErrorPageHelper
	{
		/// <summary>
		/// Resolved once, relative to the entry assembly's folder, under ErrorPage/Error.html.
		/// </summary>
		private readonly Uri _staticErrorPageUri;
        private Dictionary<SharedViewsErrorType, string> errors = new Dictionary<SharedViewsErrorType, string>();

		// Use singleton instance to avoid creating redundant helper upon each error encountered
		internal static HtmlErrorPageHelper Instance = new HtmlErrorPageHelper();

		private HtmlErrorPageHelper()
		{
			var entryAssemblyPath = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
			_staticErrorPageUri = new Uri(Path.Combine(entryAssemblyPath, "ErrorPage", "Error.html"));
			errors.Add(SharedViewsErrorType.InternetDisconnected, "InternetDisconnected");
			errors.Add(SharedViewsErrorType.TimeOut, "TimeOut");
			errors.Add(SharedViewsErrorType.ServiceNotAvailable, "ServiceNotAvailable");
			errors.Add(SharedViewsErrorType.UnknownError, "UnknownError");
			errors.Add(SharedViewsErrorType.NetworkNotAvailable, "NetworkNotAvailable");
		}

		/// <summary>
		/// Example: an en-US culture and TimeOut give the page's absolute file URI followed by
		/// ?lang=en-US&amp;scheme=&lt;ColorTheme&gt;&amp;err=TimeOut.
		/// </summary>
		public string BuildErrorPageUrl(SharedViewsErrorType errorType)
		{
			var urlFormat = "{0}?lang={1}&scheme={2}&err={3}";
			var languageCode = CultureInfo.CurrentUICulture.Name;
			// An error type that the constructor did not add throws KeyNotFoundException here.
			var errorKey = errors[errorType];
			return string.Format(urlFormat, _staticErrorPageUri.AbsoluteUri, languageCode, ShareViewProxy.ColorTheme, errorKey);
		}
	}
}
