/*
 * Reports a finished send with the request and response bodies in binary and text form plus the
 * response headers; the setters are internal.
 */
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class HttpSendFinishArgs
	{
		public object Sender { get; internal set; }
		public byte[] RequestBinaryContent { get; internal set; }
		public string RequestTextContent { get; internal set; }
		public byte[] ResponseBinaryContent { get; internal set; }
		public string ResponseTextContent { get; internal set; }
		public NameValueCollection ResponseHeaders { get; internal set; }
	}
}
