using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines arguments for an HTTP request.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpRequestArgs : Dynamic
    {
        /// <summary>
        /// The sender of the request.
        /// </summary>
        public object Sender { get; set; }

        /// <summary>
        /// The method.
        /// </summary>
        public HttpMethod Method { get; set; }

        /// <summary>
        /// The binary content (use for binary uploads).
        /// </summary>
        public byte[] BinaryContent { get; set; }

        /// <summary>
        /// The text content (use for text or form uploads).
        /// </summary>
        public string TextContent { get; set; }

        /// <summary>
        /// The URL.
        /// </summary>
        public string Url { get; set; }

        private NameValueCollection _Headers;
        /// <summary>
        /// The headers.
        /// </summary>
        public NameValueCollection Headers 
        {
            get
            {
                return _Headers;
            }
            set
            {
                // Assigning null gives an empty collection, so Headers is never null.
                if (value == null)
                {
                    _Headers = new NameValueCollection();
                }
                else
                {
                    _Headers = value;
                }
            }
        }

        /// <summary>
        /// The timeout in milliseconds.
        /// </summary>
        public int Timeout { get; set; }

        /// <summary>
        /// A callback called when a request is created.
        /// </summary>
        public Action1<HttpRequestCreatedArgs> OnRequestCreated { get; set; }

        /// <summary>
        /// A callback called when a response is received.
        /// </summary>
        public Action1<HttpResponseReceivedArgs> OnResponseReceived { get; set; }

        /// <summary>
        /// Construct a new HTTP request args.
        /// </summary>
        public HttpRequestArgs()
            : base()
        {
            // The defaults are a 15-second timeout and POST, not GET. Callers wanting GET must set
            // Method, as DownloadFile does.
            Timeout = 15000;
            Method = HttpMethod.Post;
            _Headers = new NameValueCollection();
        }
    }
}
