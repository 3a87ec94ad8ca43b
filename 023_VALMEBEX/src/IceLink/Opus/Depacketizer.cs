using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Opus
{
    /// <summary>
    /// Opus depacketizer.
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
                return "Opus Depacketizer";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        public Depacketizer() : this(Format.DefaultConfig)
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Depacketizer(AudioConfig config)
            : base(new Opus.Format(config))
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        /// <param name="input">A packetizer.</param>
        public Depacketizer(IAudioOutput input)
            : this(input.Config)
        {
            // The config is taken from the input before the input is linked, so the formats agree.
            AddInput(input);
        }

        #endregion
    }
}
