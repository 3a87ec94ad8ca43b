using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines arguments for a send start.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpSendStartArgs
    {
        /// <summary>
        /// The object that is to start sending.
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
    }
}
