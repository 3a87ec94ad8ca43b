using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents datagram socket create arguments.
    /// </summary>
    [ComVisible(true)]
    public class DatagramSocketCreateArgs
    {
        /// <summary>
        /// Gets whether to use IPv6.
        /// </summary>
        public bool IPv6 { get; private set; }

        /// <summary>
        /// Gets or sets an application-level index indicating which stream these socket arguments are paired with.
        /// </summary>
        public int StreamIndex { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="DatagramSocketCreateArgs" /> class.
        /// </summary>
        /// <param name="ipv6">If set to <c>true</c>, use IPv6.</param>
        public DatagramSocketCreateArgs(bool ipv6)
        {
            // IPv6 can only be set here and is read-only afterwards.
            IPv6 = ipv6;
        }
    }
}
