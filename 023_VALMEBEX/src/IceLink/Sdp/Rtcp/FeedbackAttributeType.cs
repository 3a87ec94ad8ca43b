namespace VALMEBEX.IceLink.Sdp.Rtcp
{
    /// <summary>
    /// A list of well-known RTCP feedback attribute types.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FeedbackAttributeType
    {
        /// <summary>
        /// The ACK feedback attribute type.
        /// </summary>
        public static string Ack
        {
            get
            {
                return "ack";
            }
        }

        /// <summary>
        /// The APP feedback attribute type.
        /// </summary>
        public static string App
        {
            get
            {
                return "app";
            }
        }

        /// <summary>
        /// The CCM feedback attribute type.
        /// </summary>
        public static string Ccm
        {
            get
            {
                return "ccm";
            }
        }

        /// <summary>
        /// The NACK feedback attribute type.
        /// </summary>
        public static string Nack
        {
            get
            {
                return "nack";
            }
        }

        /// <summary>
        /// The REMB feedback attribute type.
        /// </summary>
        public static string Remb
        {
            get
            {
                // The REMB type string is "goog-remb", not "remb"; parsing and writing both depend
                // on this exact text.
                return "goog-remb";
            }
        }
    }
}
