using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcmu
{
    /// <summary>
    /// Represents an audio depacketizer for G.711u.
    /// </summary>
    [ComVisible(true)]
    public class Depacketizer : BasicAudioDepacketizer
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
                return "PCMU (G.711u) Depacketizer";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        public Depacketizer() : this(G711.Format.DefaultConfig)
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Depacketizer(AudioConfig config)
            : base(new Pcmu.Format(config))
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        /// <param name="input">A packetizer.</param>
        public Depacketizer(IAudioOutput input)
            : this(input.Config)
        {
            // The config is taken from the input before the input is linked.
            AddInput(input);
        }

        #endregion
    }
}
