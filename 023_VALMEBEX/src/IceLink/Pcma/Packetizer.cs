using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcma
{
    /// <summary>
    /// Represents an audio packetizer for G.711a.
    /// </summary>
    [ComVisible(true)]
    public class Packetizer : BasicAudioPacketizer
    {
        #region Label

        /// <summary>
        /// Gets a friendly label for the pipeline component.
        /// </summary>
        public override string Label
        {
            get
            {
                // The label names this component when it appears in pipeline output.
                return "PCMA (G.711a) Packetizer";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Create a new instance of the <see cref="Packetizer" /> class.
        /// </summary>
        public Packetizer() : this(G711.Format.DefaultConfig)
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Packetizer" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Packetizer(AudioConfig config)
            : base(new Pcma.Format(config))
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Packetizer" /> class.
        /// </summary>
        /// <param name="input">An encoder.</param>
        public Packetizer(IAudioOutput input)
            : this(input.Config)
        {
            // The format comes from the encoder's config before the link is made.
            AddInput(input);
        }

        #endregion
    }
}
