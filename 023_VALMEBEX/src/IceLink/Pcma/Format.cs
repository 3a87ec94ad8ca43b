using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcma
{
    /// <summary>
    /// Represents a stream format.
    /// </summary>
    [ComVisible(true)]
    public class Format : G711.Format
    {
        /// <summary>
        /// Create a new instance of the <see cref="Format" /> class.
        /// </summary>
        public Format() : this(DefaultConfig)
        { }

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
            : base(AudioFormat.PcmaName, clockRate, channelCount)
        {
            // Static payload type 8 is the standard RTP number for PCMA.
            StaticPayloadType = 8;
        }
    }
}
