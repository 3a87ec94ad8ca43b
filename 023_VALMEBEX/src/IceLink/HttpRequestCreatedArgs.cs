using System.Net;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines arguments for a request being created.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpRequestCreatedArgs
    {
        /// <summary>
        /// The the original request arguments.
        /// </summary>
        public HttpRequestArgs RequestArgs { get; set; }

        /// <summary>
        /// The sender of the request.
        /// </summary>
        public object Sender { get; set; }

        /// <summary>
        /// The request.
        /// </summary>
        public WebRequest Request { get; set; }
    }
}
