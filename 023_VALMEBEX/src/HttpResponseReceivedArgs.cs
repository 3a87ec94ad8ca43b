/*
 * Carries the result of an HTTP exchange: the originating request arguments, the sender, the
 * WebResponse and the body bytes.
 */
using System.Net;
using System.Net.Sockets;

namespace VALMEBEX
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class HttpResponseReceivedArgs
    {
        public HttpRequestArgs RequestArgs { get; set; }
        public object Sender { get; set; }
        public WebResponse Response { get; set; }
        public byte[] Content { get; set; }
    }
}
