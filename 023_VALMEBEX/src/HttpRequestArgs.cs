/*
 * Carries the settings for one HTTP request: method, URL, text or binary body, headers, timeout,
 * and optional callbacks for the created request and the received response.
 */
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
    [ComVisible(true)]
    public class HttpRequestArgs : Dynamic
    {
        private NameValueCollection _Headers;

        public object Sender { get; set; }

        public HttpMethod Method { get; set; }

        public byte[] BinaryContent { get; set; }

        public string TextContent { get; set; }

        public string Url { get; set; }

        /// <summary>
        /// Setting null stores a new empty collection, so Headers never returns null.
        /// </summary>
        public NameValueCollection Headers { get { return _Headers; } set { if (value == null) _Headers = new NameValueCollection(); else _Headers = value; } }

        public int Timeout { get; set; }

        public SingleAction<HttpRequestCreatedArgs> OnRequestCreated { get; set; }
        public SingleAction<HttpResponseReceivedArgs> OnResponseReceived { get; set; }

        /// <summary>
        /// Defaults: Timeout 15000, method Post, no headers.
        /// </summary>
        public HttpRequestArgs()
        {
            this.Timeout = 15000;
            this.Method = HttpMethod.Post;
            _Headers = new NameValueCollection();
        }
    }
}
