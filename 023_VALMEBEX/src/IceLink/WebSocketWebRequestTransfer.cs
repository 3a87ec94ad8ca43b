using System;
using System.Threading;
using System.Collections.Specialized;
using System.Collections.Generic;

namespace VALMEBEX
{
	/// <summary>
	/// A default <c>WebSocketTransfer</c> built atop native <c>HttpWebRequest</c>.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class WebSocketWebRequestTransfer : WebSocketTransfer
	{
		private WebSocket WebSocket { get; set; }

		private WebSocketRequest ActiveRequest;

		private readonly List<WebSocketRequest> PendingRequests = new List<WebSocketRequest>();

		/// <summary>
		/// Creates a new instance of <c>WebSocketWebRequestTransfer</c>.
		/// </summary>
		/// <param name="url">The target <c>WebSocket</c> URL.</param>
		public WebSocketWebRequestTransfer(string url)
			: base(url)
		{ }

		/// <summary>
		/// Opens the opening handshake for the <c>WebSocket</c>.
		/// </summary>
		/// <param name="headers">Custom HTTP headers.</param>
		public override void Open(NameValueCollection headers)
		{
			// Opening again replaces any existing socket, closing the previous one first.
			if (WebSocket != null)
			{
				WebSocket.Close();
				WebSocket = null;
			}
			lock (PendingRequests)
			{
				PendingRequests.Clear();
			}
			WebSocket = new WebSocket(Url);
			try
			{
				// Open failures are logged and swallowed, so callers learn of them only through
				// the failure callbacks.
				WebSocket.Open(new WebSocketOpenArgs()
				{
					HandshakeTimeout = HandshakeTimeout,
					Headers = headers,
					OnSuccess = ConnectSuccess,
					OnFailure = ConnectFailure,
					OnStreamFailure = StreamFailure,
					OnRequestCreated = OnRequestCreated,
					OnResponseReceived = OnResponseReceived,
					OnReceive = Receive,
					Sender = Sender
				});
			}
			catch (Exception ex)
			{
				Log.Error("Could not open WebSocket.", ex);
			}
		}

		private void ConnectSuccess(WebSocketOpenSuccessArgs e)
		{
			if (OnOpenSuccess != null)
			{
				OnOpenSuccess(e);
			}
		}

		private void ConnectFailure(WebSocketOpenFailureArgs e)
		{
			if (OnOpenFailure != null)
			{
				OnOpenFailure(e);
			}
		}

		private void StreamFailure(WebSocketStreamFailureArgs e)
		{
			if (OnStreamFailure != null)
			{
				OnStreamFailure(e);
			}
		}

		private void Receive(WebSocketReceiveArgs e)
		{
			// Each received message is answered against the oldest pending request, in send order;
			// with none pending, it goes to the last answered request.
			WebSocketRequest request;
			lock (PendingRequests)
			{
				if (PendingRequests.Count > 0)
				{
					ActiveRequest = PendingRequests[0];
					PendingRequests.RemoveAt(0);
				}
				request = ActiveRequest;
			}
			request.Callback(new HttpResponseArgs(request.Args) {
				TextContent = e.TextMessage,
				BinaryContent = e.BinaryMessage
			});
		}

		/// <summary>
		/// Sends an HTTP request to the <c>WebSocket</c> host.
		/// </summary>
		/// <param name="requestArgs">The request arguments.</param>
		/// <exception cref="System.Exception">Thrown if the request fails.</exception>
		public override HttpResponseArgs Send(HttpRequestArgs requestArgs)
		{
			throw new Exception("Synchronous WebSockets are not supported.");
		}

		/// <summary>
		/// Asynchronously sends and HTTP request to the <c>WebSocket</c> host.
		/// </summary>
		/// <param name="requestArgs">The request arguments.</param>
		/// <param name="callback">The completion callback.</param>
		public override void SendAsync(HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback)
		{
			try
			{
				var request = new WebSocketRequest()
				{
					Args = requestArgs,
					Callback = callback
				};

				var sendArgs = new WebSocketSendArgs()
				{
					Timeout = request.Args.Timeout,
					TextMessage = request.Args.TextContent,
					BinaryMessage = request.Args.BinaryContent
				};

				// The request must be recorded before sending, because a reply may arrive on
				// Receive before Send returns.
				lock (PendingRequests)
				{
					PendingRequests.Add(request);
				}
				try
				{
					WebSocket.Send(sendArgs);
				}
				catch
				{
					lock (PendingRequests)
					{
						PendingRequests.Remove(request);
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				// Failures are reported through the callback with status 0 rather than thrown,
				// including when no socket has been opened.
				callback(new HttpResponseArgs(requestArgs)
				{
					Exception = ex,
					StatusCode = 0
				});
			}
		}

		/// <summary>
		/// Shuts down the <c>WebSocket</c>.
		/// </summary>
		public override void Shutdown()
		{
			// Handlers are cleared before closing so events raised during close do not reach the
			// caller.
			OnOpenFailure = null;
			OnOpenSuccess = null;
			OnRequestCreated = null;
			OnResponseReceived = null;
			OnStreamFailure = null;
			// Throws if Open was never called, since WebSocket is still null.
			WebSocket.Close();
			WebSocket = null;
		}
	}
}
