namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Encapsulates a single local or remote audio track.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IAudioTrack : IMediaTrack
    {
        /// <summary>
        /// Triggered when an audio level is detected.
        /// </summary>
        event Action1<double> OnLevel;

        /// <summary>
        /// The gain to apply to the track. Values are from 0.0 (no gain) to 1.0 (max gain).
        /// The default value is 1.
        /// </summary>
        double Gain
        {
            // With the default of 1, Gain sits at its documented maximum. Values outside 0.0 to
            // 1.0 are not rejected by this contract.
            get;
            set;
        }

        /// <summary>
        /// The volume to apply to the track. Values are from 0.0 (mute) to 1.0 (max volume).
        /// The default value is 1.
        /// </summary>
        double Volume
        {
            // Volume is set through its own property, separate from Gain. At 0.0 the track is
            // muted.
            get;
            set;
        }
    }
}
