/*
 * Serves as the base for WebSocket clients: subclasses supply opening with headers, blocking and
 * callback-based sending, and shutdown. This class holds the endpoint URL, the handshake and
 * stream timeouts, a sender object and optional callbacks for request creation, response receipt,
 * open success or failure, and stream failure.
 */
using System;
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	/// <summary>WebSocketをやり取りする。</summary>
	[ComVisible(true)]
	public abstract class WebSocketTransfer
	{
		/// <summary>URL</summary>
		private string _Url;

		/// <summary>WebSocketを開始する。</summary>
		public abstract void Open(NameValueCollection headers);

		/// <summary>WebSocketを送信する。</summary>
		public abstract HttpResponseArgs Send(HttpRequestArgs requestArgs);

		/// <summary>WebSocketを非同期で送信する。</summary>
		public abstract void SendAsync(HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback);

		/// <summary>WebSocketを終了する。</summary>
		public abstract void Shutdown();

		public string Url
		{
			get
			{
				return _Url;
			}
			set
			{
				value = value.Replace("https://", "wss://");
				value = value.Replace("http://", "ws://");
				_Url = value;
			}
		}

		public int HandshakeTimeout
		{
			get;
			set;
		}

		public int StreamTimeout
		{
			get;
			set;
		}

		public object Sender
		{
			get;
			set;
		}

		public SingleAction<HttpRequestCreatedArgs> OnRequestCreated
		{
			get;
			set;
		}

		public SingleAction<HttpResponseReceivedArgs> OnResponseReceived
		{
			get;
			set;
		}

		public SingleAction<WebSocketOpenSuccessArgs> OnOpenSuccess
		{
			get;
			set;
		}

		public SingleAction<WebSocketOpenFailureArgs> OnOpenFailure
		{
			get;
			set;
		}

		public SingleAction<WebSocketStreamFailureArgs> OnStreamFailure
		{
			get;
			set;
		}

		public WebSocketTransfer(string url)
		{
			// Assigns through the property so the scheme rewrite also applies to the constructor
			// argument.
			Url = url;
		}
	}
}
