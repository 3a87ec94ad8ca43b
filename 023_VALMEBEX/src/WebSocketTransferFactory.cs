using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class WebSocketTransferFactory
	{
		public static SingleFunction<string, WebSocketTransfer> CreateWebSocketTransfer { get; set; }
		
		// Default
		
		public static WebSocketTransfer GetWebSocketTransfer(string url)
		{
			if (CreateWebSocketTransfer == null)
				CreateWebSocketTransfer = DefaultCreateWebSocketTransfer;
			var t = CreateWebSocketTransfer(url);
			if (t == null)
				t = DefaultCreateWebSocketTransfer(url);
			return t;
		}
		
		// Default
		
		internal static WebSocketTransfer DefaultCreateWebSocketTransfer(string url)
		{
			return new WebSocketWebRequestTransfer(url);
		}
	}
}
