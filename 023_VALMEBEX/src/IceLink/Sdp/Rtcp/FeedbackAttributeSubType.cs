namespace VALMEBEX.IceLink.Sdp.Rtcp
{
    /// <summary>
    /// A list of well-known RTCP feedback attribute subtypes.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FeedbackAttributeSubType
    {
        /// <summary>
        /// The PLI feedback attribute subtype.
        /// </summary>
        public static string Pli
        {
            get
            {
                // The subtypes are lowercase literals, and matching against parsed text is
                // case-sensitive.
                return "pli";
            }
        }

        /// <summary>
        /// The SLI feedback attribute subtype.
        /// </summary>
        public static string Sli
        {
            get
            {
                return "sli";
            }
        }

        /// <summary>
        /// The RPSI feedback attribute subtype.
        /// </summary>
        public static string Rpsi
        {
            get
            {
                return "rpsi";
            }
        }

        /// <summary>
        /// The FIR feedback attribute subtype.
        /// </summary>
        public static string Fir
        {
            get
            {
                return "fir";
            }
        }

        /// <summary>
        /// The LRR feedback attribute subtype.
        /// </summary>
        public static string Lrr
        {
            get
            {
                return "lrr";
            }
        }
    }
}
