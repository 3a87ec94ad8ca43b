using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcm
{
    /// <summary>
    /// Represents an audio depacketizer for PCM audio.
    /// </summary>
    [ComVisible(true)]
    public class Depacketizer : BasicAudioDepacketizer
    {
        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Depacketizer(AudioConfig config)
            : base(new Format(config))
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Depacketizer" /> class.
        /// </summary>
        /// <param name="input">A packetizer.</param>
        public Depacketizer(IAudioOutput input)
            : this(input.Config)
        {
            // The format comes from the input's config first, so the depacketizer always matches
            // the upstream clock rate and channel count.
            AddInput(input);
        }
    }
}
