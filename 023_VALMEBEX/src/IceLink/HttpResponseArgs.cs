using System;
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines arguments for an HTTP response.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpResponseArgs
    {
        /// <summary>
        /// The binary content.
        /// </summary>
        public byte[] BinaryContent { get; set; }

        /// <summary>
        /// The text content.
        /// </summary>
        public string TextContent { get; set; }

        /// <summary>
        /// The status code.
        /// </summary>
        public int StatusCode { get; set; }

        /// <summary>
        /// The HTTP headers.
        /// </summary>
        public NameValueCollection Headers { get; private set; }

        /// <summary>
        /// The exception thrown.
        /// </summary>
        public Exception Exception { get; set; }

        /// <summary>
        /// The original HTTP request arguments.
        /// </summary>
        public HttpRequestArgs RequestArgs { get; set; }

        private HttpResponseArgs()
        {
            // Headers is always an empty collection to start with, so readers can index it without
            // a null check.
            Headers = new NameValueCollection();           
        }

        /// <summary>
        /// Constructs new HTTP response arguments.
        /// </summary>
        /// <param name="requestArgs">The HTTP request arguments.</param>
        public HttpResponseArgs(HttpRequestArgs requestArgs) : this()
        {
            // RequestArgs must be set, because the send-finish hook reads Sender and content
            // through it.
            RequestArgs = requestArgs;
        }
    }
}
