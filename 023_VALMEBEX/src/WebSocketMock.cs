using System;
using System.Net;

namespace VALMEBEX
{
	/// <summary>
	/// The WebSocket handshake request, shown to OnRequestCreated as a <see cref="WebRequest" />
	/// so that callers can add headers before it is written to the socket.
	/// </summary>
	public class WebSocketMockRequest : WebRequest
	{
		private Uri _RequestUri;
		private WebHeaderCollection _Headers = new WebHeaderCollection();

		public override Uri RequestUri { get { return _RequestUri; } }

		public override string Method { get; set; }

		public override WebHeaderCollection Headers
		{
			get { return _Headers; }
			set { _Headers = value ?? new WebHeaderCollection(); }
		}

		public void SetRequestUri(Uri requestUri)
		{
			_RequestUri = requestUri;
		}
	}

	/// <summary>
	/// The WebSocket handshake response, shown to OnResponseReceived as a <see cref="WebResponse" />.
	/// </summary>
	public class WebSocketMockResponse : WebResponse
	{
		private Uri _ResponseUri;
		private string _ContentType;
		private long _ContentLength;
		private WebHeaderCollection _Headers = new WebHeaderCollection();

		public int StatusCode { get; set; }

		public override Uri ResponseUri { get { return _ResponseUri; } }

		public override string ContentType { get { return _ContentType; } set { _ContentType = value; } }

		public override long ContentLength { get { return _ContentLength; } set { _ContentLength = value; } }

		public override WebHeaderCollection Headers { get { return _Headers; } }

		public void SetResponseUri(Uri responseUri)
		{
			_ResponseUri = responseUri;
		}

		public void SetContentType(string contentType)
		{
			_ContentType = contentType;
		}

		public void SetContentLength(long contentLength)
		{
			_ContentLength = contentLength;
		}
	}
}
