namespace VALMEBEX.IceLink.G722
{
    /// <summary>
    /// Depacketizes RTP containing G.722.
    /// </summary>
    /// <seealso cref="VALMEBEX.IceLink.G722.Packetizer" />
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Depacketizer : BasicAudioDepacketizer
    {
        /// <summary>
        /// Gets a label for this object suitable for
        /// logging or debugging purposes.
        /// </summary>
        public override string Label
        {
            get { return "G.722 Depacketizer"; }
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Depacketizer()
            : this(Format.DefaultConfig)
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Depacketizer(AudioConfig config)
            //Clock rate specified in RFC 3551 as 8000, regardless of actual codec clock rate. 
            //http://tools.ietf.org/html/rfc3551#section-4.5.2
            : base(new Format(8000, 1), new Format(config))
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Depacketizer(IAudioOutput input)
            : this(input.Config)
        {
            // The input is RTP at 8000 Hz and the output follows the given config. This is the
            // reverse of the Packetizer's pair, and both must keep 8000 so the two ends agree on
            // the RTP clock.
            AddInput(input);
        }
    }
}
