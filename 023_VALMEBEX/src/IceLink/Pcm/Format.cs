using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcm
{
    /// <summary>
    /// Represents a stream format.
    /// </summary>
    [ComVisible(true)]
    public class Format : AudioFormat
    {
        /// <summary>
        /// Create a new instance of the <see cref="Format" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Format(AudioConfig config)
            : this(config.ClockRate, config.ChannelCount)
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Format" /> class.
        /// </summary>
        /// <param name="clockRate">Clock rate, in Hz.</param>
        /// <param name="channelCount">Channel count.</param>
        public Format(int clockRate, int channelCount)
            : base(AudioFormat.PcmName, clockRate, channelCount)
        {
            // Uncompressed PCM is fixed bitrate and little-endian, and the encoders and decoders
            // here read and write samples in that byte order.
            IsFixedBitrate = true;
            LittleEndian = true;
        }
    }
}
