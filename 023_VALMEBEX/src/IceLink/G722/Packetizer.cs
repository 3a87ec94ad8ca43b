namespace VALMEBEX.IceLink.G722
{
    /// <summary>
    /// Packetization for RTP containing G.722.
    /// </summary>
    /// <seealso cref="VALMEBEX.IceLink.G722.Depacketizer" />
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Packetizer : BasicAudioPacketizer
    {
        /// <summary>
        /// Gets a label for this object suitable for
        /// logging or debugging purposes.
        /// </summary>
        public override string Label
        {
            get { return "G.722 Packetizer"; }
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Packetizer()
            : this(new Format().Config)
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Packetizer(AudioConfig config)
            //Clock rate specified in RFC 3551 as 8000, regardless of actual codec clock rate. 
            //http://tools.ietf.org/html/rfc3551#section-4.5.2
            : base(new Format(config), new Format(8000, 1))
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Packetizer(IAudioOutput input)
            : this(input.Config)
        {
            // Takes G.722 at the config rate in and emits RTP at 8000 Hz. This is the reverse of
            // the Depacketizer's pair, so both ends use the same RTP clock.
            AddInput(input);
        }
    }
}
