/*
 * Reports a send as it starts, with the sender and request body; the setters are internal.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class HttpSendStartArgs
	{
		public object Sender { get; internal set; }
		public byte[] RequestBinaryContent { get; internal set; }
		public string RequestTextContent { get; internal set; }
	}
}
