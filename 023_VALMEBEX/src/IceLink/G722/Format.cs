namespace VALMEBEX.IceLink.G722
{
    /// <summary>
    /// Represents the format of G.722 audio.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Format : AudioFormat
    {
        /// <summary>
        /// Gets the default clock rate (in hertz).
        /// </summary>
        public static int DefaultClockRate
        {
            // The real sample rate. The RTP side runs at 8000 instead, as set in the Packetizer
            // and Depacketizer.
            get { return 16000; }
        }

        /// <summary>
        /// Gets the default channel count.
        /// </summary>
        public static int DefaultChannelCount
        {
            get { return 1; }
        }

        /// <summary>
        /// Gets the default configuration.
        /// </summary>
        public static AudioConfig DefaultConfig
        {
            get { return new AudioConfig(DefaultClockRate, DefaultChannelCount); }
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Format()
            : this(DefaultConfig)
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Format(AudioConfig config)
            : this(config.ClockRate, config.ChannelCount)
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Format(int clockRate, int channelCount)
            : base(AudioFormat.G722Name, clockRate, channelCount)
        {
            // The fixed rate is why the Encoder reports equal minimum and maximum bitrates.
            IsFixedBitrate = true;
            // 9 is the static RTP payload type for G.722.
            StaticPayloadType = 9;
        }
    }
}
