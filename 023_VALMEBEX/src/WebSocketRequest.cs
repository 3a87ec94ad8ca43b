/*
 * Pairs an HTTP request's arguments with the callback that receives its response.
 */
using System.ServiceModel.Channels;
using System.Collections.Concurrent;

namespace VALMEBEX {
    internal class WebSocketRequest {
        public HttpRequestArgs Args { get; set; }
        public SingleAction<HttpResponseArgs> Callback { get; set; }
    }
}
