namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An element that accepts and produces audio frames.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IAudioOutput : IMediaOutput<IAudioOutput, IAudioInput, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>, IAudioElement
    {
        /// <summary>
        /// The audio configuration.
        /// </summary>
        AudioConfig Config
        {
            // Read-only here, so callers cannot replace the configuration through this interface.
            get;
        }

        /// <summary>
        /// The volume to apply to the signal. Values are from 0.0 (mute) to 1.0 (max volume).
        /// The default value is 1.
        /// </summary>
        double Volume
        {
            // The 0.0 to 1.0 range is only documented; nothing in this contract clamps
            // out-of-range values.
            get;
            set;
        }
    }
}
