namespace VALMEBEX.IceLink.Vp9
{
    /// <summary>
    /// Represents the VP9 video format.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Format : VideoFormat
    {
        /// <summary>
        /// Uses the VP9 name with the base class's default clock rate.
        /// </summary>
        public Format() : base(VideoFormat.Vp9Name)
        {
        }

        public Format(int clockRate) : base(VideoFormat.Vp9Name, clockRate)
        {
        }
    }
}
