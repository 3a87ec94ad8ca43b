using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Represents a Matroska video display unit.
    /// </summary>
    [ComVisible(true)]
    public class VideoDisplayUnit
    {
        #region Types

        /// <summary>
        /// Pixels.
        /// </summary>
        public static long Pixels { get { return 0x00; } }

        /// <summary>
        /// Centimeters.
        /// </summary>
        public static long Centimeters { get { return 0x01; } }

        /// <summary>
        /// Inches.
        /// </summary>
        public static long Inches { get { return 0x02; } }

        /// <summary>
        /// Display aspect ratio.
        /// </summary>
        public static long DisplayAspectRatio { get { return 0x03; } }

        #endregion
    }
}
