using System;
using System.Linq;
using System.Collections.Specialized;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An abstract <c>WebSocket</c> transfer that may be derived for fully customized
	/// <c>WebSocket</c> support.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class WebSocketTransfer
	{
		/// <summary>
		/// Holds the URL after scheme rewriting, never the raw value passed in.
		/// </summary>
		private string _Url;

		/// <summary>
		/// The <c>WebSocket</c> URI.
		/// </summary>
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

		/// <summary>
		/// Gets or sets the <c>WebSocket</c> opening handshake
		/// timeout in milliseconds.
		/// </summary>
		public int HandshakeTimeout { get; set; }

		/// <summary>
		/// Gets or sets the stream timeout on operations concerning
		/// the <c>WebSocket</c> streams in milliseconds.
		/// </summary>
		public int StreamTimeout { get; set; }

		/// <summary>
		/// Gets or sets a user-defined object that is passed back
		/// to event handlers.
		/// </summary>
		public object Sender { get; set; }

		/// <summary>
		/// Overridable event to customize the creation of the
		/// web request object used to open the <c>WebSocket</c>.
		/// </summary>
		public Action1<HttpRequestCreatedArgs> OnRequestCreated { get; set; }

		/// <summary>
		/// Overridable event to customize the receipt of the
		/// open handshake response from the <c>WebSocket</c>
		/// host.
		/// </summary>
		public Action1<HttpResponseReceivedArgs> OnResponseReceived { get; set; }

		/// <summary>
		/// Overridable event to customize the successful receipt
		/// of the upgraded, open HTTP response from the <c>WebSocket</c>
		/// host during the opening handshake prior to usage, allowing
		/// for certificate inspection.
		/// </summary>
		public Action1<WebSocketOpenSuccessArgs> OnOpenSuccess { get; set; }

		/// <summary>
		/// Overridable event to customize the failure of the
		/// opening handshake for the <c>WebSocket</c>.
		/// </summary>
		public Action1<WebSocketOpenFailureArgs> OnOpenFailure { get; set; }

		/// <summary>
		/// Overridable event to customize the failure of the connected
		/// streams within an active <c>WebSocket</c>.
		/// </summary>
		public Action1<WebSocketStreamFailureArgs> OnStreamFailure { get; set; }

		/// <summary>
		/// Creates a new instance of <c>WebSocketTransfer</c>.
		/// </summary>
		/// <param name="url">The target <c>WebSocket</c> URL.</param>
		public WebSocketTransfer(string url)
		{
			// Assigning through the property means the scheme rewrite also applies to the
			// constructor argument.
			Url = url;
		}

		/// <summary>
		/// Opens the opening handshake for the <c>WebSocket</c>.
		/// </summary>
		/// <param name="headers">Custom HTTP headers.</param>
		public abstract void Open(NameValueCollection headers);

		/// <summary>
		/// Sends an HTTP request to the <c>WebSocket</c> host.
		/// </summary>
		/// <param name="requestArgs">The request arguments.</param>
		/// <exception cref="System.Exception">Thrown if the request fails.</exception>
		public abstract HttpResponseArgs Send(HttpRequestArgs requestArgs);

		/// <summary>
		/// Asynchronously sends and HTTP request to the <c>WebSocket</c> host.
		/// </summary>
		/// <param name="requestArgs">The request arguments.</param>
		/// <param name="callback">The completion callback.</param>
		public abstract void SendAsync(HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback);

		/// <summary>
		/// Shuts down the <c>WebSocket</c>.
		/// </summary>
		public abstract void Shutdown();
	}
}
