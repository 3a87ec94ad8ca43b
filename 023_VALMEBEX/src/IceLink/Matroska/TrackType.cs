using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Represents a Matroska track type.
    /// </summary>
    [ComVisible(true)]
    public class TrackType
    {
        #region Types

        /// <summary>
        /// The video type.
        /// </summary>
        public static long Video { get { return 0x01; } }

        /// <summary>
        /// The audio type.
        /// </summary>
        public static long Audio { get { return 0x02; } }

        /// <summary>
        /// The complex type.
        /// </summary>
        public static long Complex { get { return 0x03; } }

        /// <summary>
        /// The logo type.
        /// </summary>
        public static long Logo { get { return 0x10; } }

        /// <summary>
        /// The subtitle type.
        /// </summary>
        public static long Subtitle { get { return 0x11; } }

        /// <summary>
        /// The button type.
        /// </summary>
        public static long Button { get { return 0x12; } }

        /// <summary>
        /// The control type.
        /// </summary>
        public static long Control { get { return 0x20; } }

        #endregion
    }
}
