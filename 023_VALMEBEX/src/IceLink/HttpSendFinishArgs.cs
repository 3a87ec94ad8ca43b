using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines arguments for send finish.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpSendFinishArgs
    {
        /// <summary>
        /// The object that is in the process of sending.
        /// </summary>
        public object Sender { get; internal set; }

        /// <summary>
        /// The request binary content.
        /// </summary>
        public byte[] RequestBinaryContent { get; internal set; }

        /// <summary>
        /// The request text content.
        /// </summary>
        public string RequestTextContent { get; internal set; }

        /// <summary>
        /// The response binary content.
        /// </summary>
        public byte[] ResponseBinaryContent { get; internal set; }

        /// <summary>
        /// The response text content.
        /// </summary>
        public string ResponseTextContent { get; internal set; }

        /// <summary>
        /// The response headers.
        /// </summary>
        public NameValueCollection ResponseHeaders { get; internal set; }
    }
}
