namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Video track configuration options.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible (true)]public class RtcVideoTrackConfig
    {
        /// <summary>
        /// Whether or not to disable VP8.
        /// </summary>
        public bool Vp8Disabled
        {
            // False by default, so every codec is enabled unless turned off.
            get;
            set;
        }

        /// <summary>
        /// Whether or not to disable H.264.
        /// </summary>
        public bool H264Disabled
        {
            get;
            set;
        }

        /// <summary>
        /// Whether or not to disable VP9.
        /// </summary>
        public bool Vp9Disabled
        {
            get;
            set;
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public RtcVideoTrackConfig()
        {
        }
    }
}
