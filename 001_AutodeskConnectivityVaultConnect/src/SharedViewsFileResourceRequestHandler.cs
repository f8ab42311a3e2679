using System;
using System.IO;
using System.Linq;
using CefSharp;
using CefSharp.Handler;
using Connectivity.Common.Vault.Interfaces.ShareView;

namespace Autodesk.Connectivity.VaultConnect
{
	// This class provides the handler for SERVERLESS requests
	public class SharedViewsFileResourceRequestHandler : ResourceRequestHandler
	{
		private SharedViewsActivityControl m_control;

		public SharedViewsFileResourceRequestHandler(SharedViewsActivityControl control)
		{
			m_control = control;
		}

		/// <summary>
		/// Invoked before CEF gets the resource of file request.
		/// Return null if Resource Handler doesn't meet the conditions.
		/// </summary>
		protected override IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
		{
			try
			{
				var proxy = m_control.GetProxy() as ShareViewProxy;
				var data = proxy.GetUploadSessionData();
				if (data == null)
				{
					// No Serverless Data available.
					return null;
				}

				// Get File Path Root.
				var fileFolder = data.FilePathRoot;

				// Get Target File Path
				var targetFilePath = Uri.UnescapeDataString(request.Url).Replace(SharedViewsActivityControl.URL_PREFIX, string.Empty);

				// Normalize path.
				targetFilePath = targetFilePath.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);

				// Invalid path characters are refused before building the full path. Returning
				// null leaves the request to CEF's default handling.
				if (Path.GetInvalidPathChars().Any(c => targetFilePath.Contains(c)))
				{
					return null;
				}

				// Get File Full Path.
				var targetFullPath = Path.GetFullPath(Path.Combine(fileFolder, targetFilePath));

				// Need to be under Folder.
				if (!targetFullPath.StartsWith(fileFolder.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
				{
					return null;
				}

				// Target File needs to be existing.
				if (!File.Exists(targetFullPath))
				{
					return null;
				}

				var fileExtension = Path.GetExtension(targetFullPath);
				// The MIME type comes from the extension, so ".png" gets CEF's type for PNG files.
				var mimeType = Cef.GetMimeType(fileExtension);

				// Create IResourceHandler as we can specify MIME Type and Stream.
				return ResourceHandler.FromFilePath(targetFullPath, mimeType, true);
			}
			catch
			{
				// Any exception, such as a proxy that is not a ShareViewProxy, falls back to
				// default handling.
				return null;
			}
		}
	}
}
