using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.G722
{
    /// <summary>
    /// Decodes G.722 audio.
    /// </summary>
    /// <seealso cref="VALMEBEX.IceLink.G722.Encoder" />
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Decoder : AudioDecoder
    {
        private Codec _Codec;
        /// <summary>
        /// This state carries from one frame to the next, so sharing one decoder across streams
        /// would mix their histories.
        /// </summary>
        private CodecState _CodecState;

        /// <summary>
        /// Gets a label for this object suitable for
        /// logging or debugging purposes.
        /// </summary>
        public override string Label
        {
            get { return "G.722 Decoder"; }
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Decoder()
            : this(new Format().Config)
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Decoder(AudioConfig config)
            : base(new Format(config), new IceLink.Pcm.Format(config))
        {
            _Codec = new Codec();
            // Same rate the Encoder builds its state with.
            _CodecState = new CodecState(64000);
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Decoder(IAudioOutput input)
            : this(input.Config)
        {
            AddInput(input);
        }

        /// <summary>
        /// Performs processing on a media frame.
        /// </summary>
        /// <param name="frame">The media frame to process.</param>
        /// <param name="inputBuffer">The buffer in the input format on which to perform processing.</param>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            AudioBuffer localOutputBuffer = Decode(inputBuffer);
            if (localOutputBuffer != null)
            {
                frame.AddBuffer(localOutputBuffer);
                RaiseFrame(frame);
                // The pooled buffer is returned once the frame has been raised, so anything kept
                // past RaiseFrame must be copied first.
                localOutputBuffer.Free();
            }
        }

        private AudioBuffer Decode(AudioBuffer inputBuffer)
        {
            DataBuffer inputDataBuffer = inputBuffer.DataBuffer;
            CodecState state = _CodecState;
            // Sized from the encoded length. If BitsPerSample is 8, 160 input bytes give 160 * 4 *
            // 8 / 8 = 640 output bytes.
            DataBuffer outputDataBuffer = DataBufferPool.Instance.Take(inputDataBuffer.Length * 4 * state.BitsPerSample / 8, OutputFormat.LittleEndian);
            _Codec.Decode(state, inputDataBuffer, outputDataBuffer);
            return new AudioBuffer(outputDataBuffer, OutputFormat);
        }

        protected override void DoDestroy()
        {
        }
    }
}
