using System.Collections.Generic;
using CefSharp;
using CefSharp.Enums;

namespace Autodesk.Connectivity.VaultConnect
{
	public class SharedViewsDragDropHandler : IDragHandler
	{
		/// <summary>
		/// In CefSharp, returning true cancels the drag, so drags that start in or enter the page
		/// are refused.
		/// </summary>
		public bool OnDragEnter(IWebBrowser chromiumWebBrowser, IBrowser browser, IDragData dragData, DragOperationsMask mask)
		{
			// Note: Once this method returns, current drag data gets just for deciding mouse type, with that gets updated while get out 
			// current draggable region, so if we convert it into Base64 in here, we will get WebGL Backend error (because data doesn't exist).
			// We only support Hyperlink with following method (NOTE: If we add drag & drop file, we need to do something else for File).
			return true;
		}

		/// <summary>
		/// Draggable regions are ignored, so no part of the page acts as a window drag area.
		/// </summary>
		public void OnDraggableRegionsChanged(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IList<DraggableRegion> regions)
		{
			// Not supporting
		}
	}
}
