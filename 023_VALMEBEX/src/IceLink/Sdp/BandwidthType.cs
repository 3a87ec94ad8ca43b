using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Lists bandwidth types.
    /// </summary>
    [ComVisible(true)]
    public static class BandwidthType
    {
        /// <summary>
        /// Conference total.
        /// </summary>
        public static string ConferenceTotal
        {
            // These are the exact tokens written after "b=", so they are case-sensitive. A custom
            // type can be any string passed to Bandwidth.
            get { return "CT"; }
        }

        /// <summary>
        /// Application specific.
        /// </summary>
        public static string ApplicationSpecific
        {
            get { return "AS"; }
        }

        /// <summary>
        /// RTCP senders.
        /// </summary>
        public static string RtcpSenders
        {
            get { return "RS"; }
        }

        /// <summary>
        /// RTCP receivers.
        /// </summary>
        public static string RtcpReceivers
        {
            get { return "RR"; }
        }

        /// <summary>
        /// Transport independent application-specific maximum.
        /// </summary>
        public static string TransportIndependentApplicationSpecificMaximum
        {
            get { return "TIAS"; }
        }
    }
}
