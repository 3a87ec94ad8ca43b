/*
 * Bundles an HttpWebRequest with its request arguments and completion callback, so one object
 * carries an in-flight request's context.
 */
using System.Net;

namespace VALMEBEX.IceLink
{
    internal class HttpWebRequestTransferState
    {
        public HttpWebRequest Request { get; set; }

        public HttpRequestArgs RequestArgs { get; set; }

        public Action1<HttpResponseArgs> Callback { get; set; }

        /// <summary>
        /// The constructor does not set this, so it stays null until assigned.
        /// </summary>
        public TimeoutTimer Timer { get; set; }

        public HttpWebRequestTransferState(HttpWebRequest request, HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback)
        {
            Request = request;
            RequestArgs = requestArgs;
            Callback = callback;
        }
    }
}
