using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A factory class for creating HTTP transfers.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpTransferFactory
    {
        /// <summary>
        /// A callback for creating an HTTP transfer.
        /// </summary>
        public static Function0<HttpTransfer> CreateHttpTransfer { get; set; }

        /// <summary>
        /// Gets the HTTP transfer.
        /// </summary>
        /// <returns>The HTTP transfer.</returns>
        public static HttpTransfer GetHttpTransfer()
        {
            // With no factory set, the default is installed permanently on first use.
            if (CreateHttpTransfer == null)
            {
                CreateHttpTransfer = new Function0<HttpTransfer>(DefaultCreateHttpTransfer);
            }
            var transfer = CreateHttpTransfer();
            // A factory that returns null falls back to the default transfer instead of giving
            // back null.
            if (transfer == null) { transfer = DefaultCreateHttpTransfer(); }
            return transfer;
        }

        internal static HttpTransfer DefaultCreateHttpTransfer()
        {
            return new HttpWebRequestTransfer();
        }
    }
}
