using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An HTTP request sender.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpWebRequestSender : Dynamic
    {
        /// <summary>
        /// Initializes a new instance of the HttpWebRequestSender class.
        /// </summary>
        public HttpWebRequestSender()
            : base()
        {
        }
    }
}
