using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Opus
{
    /// <summary>
    /// Represents a stream format.
    /// </summary>
    [ComVisible(true)]
    public class Format : AudioFormat
    {
        /// <summary>
        /// Default clock rate for new Opus audio formats.
        /// </summary>
        public static int DefaultClockRate
        {
            get
            {
                // The default clock rate is 48000 Hz. The packetizer also uses this value for its
                // second format whatever config it is given.
                return 48000;
            }
        }

        /// <summary>
        /// Default channel count for new Opus audio formats.
        /// </summary>
        public static int DefaultChannelCount
        {
            get
            {
                // Two channels by default, matching the fixed 48000/2 format passed by the
                // packetizer.
                return 2;
            }
        }

        /// <summary>
        /// Default config for new Opus audio formats.
        /// </summary>
        public static AudioConfig DefaultConfig
        {
            get
            {
                // A new AudioConfig is built on every read, so changing the returned object never
                // alters the defaults.
                return new AudioConfig(DefaultClockRate, DefaultChannelCount);
            }
        }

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
            : base(AudioFormat.OpusName, clockRate, channelCount)
        {
        }
    }
}
