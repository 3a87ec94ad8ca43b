using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Vp8
{
    /// <summary>
    /// Describes a VP8 format.
    /// </summary>
    [ComVisible(true)]
    public class Format : VideoFormat
    {
        #region Constructors

        /// <summary>
        /// Creates an instance of the Format class.
        /// </summary>
        public Format()
            : base(VideoFormat.Vp8Name)
        {
        }

        /// <summary>
        /// Creates an instance of the Format class.
        /// </summary>
        /// <param name="clockRate">The clock rate.</param>
        public Format(int clockRate)
            : base(VideoFormat.Vp8Name, clockRate)
        {
        }

        #endregion
    }
}
