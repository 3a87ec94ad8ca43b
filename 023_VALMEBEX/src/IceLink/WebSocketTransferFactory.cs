using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Factory class for creating <c>WebSocketTransfer</c> objects.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class WebSocketTransferFactory
	{
		/// <summary>
		/// To customize the transfer created for WebSockets, assign the Func.
		/// </summary>
		public static Function1<String, WebSocketTransfer> CreateWebSocketTransfer { get; set; }

		/// <summary>
		/// Uses the static create Func to create a WebSocketTransfer, defaulting to 
		/// <c>DefaultCreateWebSocketTransfer</c>.
		/// </summary>
		/// <param name="url">The target URI.</param>
		public static WebSocketTransfer GetWebSocketTransfer(string url)
		{
			// The default is stored on first use, so later calls go straight through the same
			// delegate.
			if (CreateWebSocketTransfer == null)
			{
				CreateWebSocketTransfer = DefaultCreateWebSocketTransfer;
			}
			// A custom factory may return null for a URL it does not handle; that case falls back
			// to the default transfer.
			var webSocketTransfer = CreateWebSocketTransfer(url);
			if (webSocketTransfer == null)
			{
				webSocketTransfer = DefaultCreateWebSocketTransfer(url);
			}
			return webSocketTransfer;
		}

		/// <summary>
		/// Default transfer used whenever no factory is assigned or the assigned one returns null.
		/// </summary>
		internal static WebSocketTransfer DefaultCreateWebSocketTransfer(string url)
		{
			return new WebSocketWebRequestTransfer(url);
		}
	}
}
