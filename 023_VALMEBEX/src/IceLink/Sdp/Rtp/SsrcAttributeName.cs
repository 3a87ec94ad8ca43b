namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A list of well-known RTP SSRC attribute names.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SsrcAttributeName
    {
        /// <summary>
        /// The CNAME SSRC attribute name.
        /// </summary>
        public static string CName
        {
            // The names are compared as plain strings elsewhere, so these literals must match the
            // parsed text exactly.
            get
            {
                return "cname";
            }
        }

        /// <summary>
        /// The previous SSRC SSRC attribute name.
        /// </summary>
        public static string PreviousSsrc
        {
            get
            {
                return "previous-ssrc";
            }
        }

        /// <summary>
        /// The format parameters SSRC attribute name.
        /// </summary>
        public static string FormatParameters
        {
            get
            {
                return "fmtp";
            }
        }

        /// <summary>
        /// The media stream ID SSRC attribute name.
        /// </summary>
        public static string MediaStreamId
        {
            get
            {
                return "msid";
            }
        }

        /// <summary>
        /// The media stream label SSRC attribute name.
        /// </summary>
        public static string MediaStreamLabel
        {
            // "mslabel" and "label" are kept alongside "msid" so those names can be recognized
            // when they appear in parsed text.
            get
            {
                return "mslabel";
            }
        }

        /// <summary>
        /// The label SSRC attribute name.
        /// </summary>
        public static string Label
        {
            get
            {
                return "label";
            }
        }
    }
}
