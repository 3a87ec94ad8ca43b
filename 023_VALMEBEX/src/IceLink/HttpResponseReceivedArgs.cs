using System.Runtime.InteropServices;
using System.Net;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines arguments for a response being received.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpResponseReceivedArgs
    {
        /// <summary>
        /// The request.
        /// </summary>
        public HttpRequestArgs RequestArgs { get; set; }

        /// <summary>
        /// The sender of the request.
        /// </summary>
        public object Sender { get; set; }

        /// <summary>
        /// The response.
        /// </summary>
        public WebResponse Response { get; set; }

        /// <summary>
        /// The content.
        /// </summary>
        public byte[] Content { get; set; }
    }
}
