using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines supported source description types.
    /// </summary>
    [ComVisible(true)]
    public class SdesItemType
    {
        /// <summary>
        /// Terminates the chunk.
        /// </summary>
        public static byte Null { get { return 0; } }

        /// <summary>
        /// Canonical name.
        /// </summary>
        public static byte CanonicalName { get { return 1; } }

        /// <summary>
        /// User name.
        /// </summary>
        public static byte UserName { get { return 2; } }

        /// <summary>
        /// Email address.
        /// </summary>
        public static byte EmailAddress { get { return 3; } }

        /// <summary>
        /// Phone number.
        /// </summary>
        public static byte PhoneNumber { get { return 4; } }

        /// <summary>
        /// Location.
        /// </summary>
        public static byte Location { get { return 5; } }

        /// <summary>
        /// Tool name.
        /// </summary>
        public static byte ToolName { get { return 6; } }

        /// <summary>
        /// Notice.
        /// </summary>
        public static byte Notice { get { return 7; } }

        /// <summary>
        /// Private extensions.
        /// </summary>
        public static byte PrivateExtensions { get { return 8; } }

        /// <summary>
        /// RTP stream ID.
        /// </summary>
        public static byte RtpStreamId { get { return 12; } }

        /// <summary>
        /// Repaired RTP stream ID.
        /// </summary>
        public static byte RepairedRtpStreamId { get { return 13; } }

        /// <summary>
        /// MID.
        /// </summary>
        public static byte Mid { get { return 15; } }
    }
}
