namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An element that accepts and produces audio frames.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IAudioInput : IMediaInput<IAudioOutput, IAudioInput, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>, IAudioElement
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
        /// The gain to apply to the signal. Values are from 0.0 (no gain) to 1.0 (max gain).
        /// The default value is 1.
        /// </summary>
        double Gain
        {
            // The range 0.0 to 1.0 is only documented; nothing in this contract clamps values
            // outside it.
            get;
            set;
        }
    }
}
