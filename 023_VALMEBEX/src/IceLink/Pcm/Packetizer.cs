using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcm
{
    /// <summary>
    /// Represents an audio packetizer for PCM audio.
    /// </summary>
    [ComVisible(true)]
    public class Packetizer : BasicAudioPacketizer
    {
        /// <summary>
        /// Create a new instance of the <see cref="Packetizer" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Packetizer(AudioConfig config)
            : base(new Format(config))
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Packetizer" /> class.
        /// </summary>
        /// <param name="input">An encoder.</param>
        public Packetizer(IAudioOutput input)
            : this(input.Config)
        {
            // The encoder's config sets the format before the link is made, so both ends agree.
            AddInput(input);
        }
    }
}
