/*
 * Carries a WebRequest together with its HttpRequestArgs and the sending object.
 */
using System.Net;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class HttpRequestCreatedArgs
	{
		public HttpRequestArgs RequestArgs { get; set; }
		public object Sender { get; set; }
		public WebRequest Request { get; set; }
	}
}
