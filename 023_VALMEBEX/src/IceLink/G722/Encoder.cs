using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.G722
{
    /// <summary>
    /// Encodes audio into G.722.
    /// </summary>
    /// <seealso cref="VALMEBEX.IceLink.G722.Decoder" />
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Encoder : AudioEncoder
    {
        private Codec _Codec;
        /// <summary>
        /// Carries from frame to frame, so one instance serves one stream.
        /// </summary>
        private CodecState _CodecState;

        /// <summary>
        /// Gets a label for this object suitable for 
        /// logging or debugging purposes.
        /// </summary>
        public override string Label
        {
            get { return "G.722 Encoder"; }
        }

        /// <summary>
        /// The minimum codec bit rate the encoder allows.
        /// </summary>
        public override int MinCodecBitrate
        {
            get { return FixedBitrate; }
        }

        /// <summary>
        /// The maximum codec bit rate the encoder allows.
        /// </summary>
        public override int MaxCodecBitrate
        {
            get { return FixedBitrate; }
        }

        /// <summary>
        /// Min and max both return this value, so rate control cannot move the bitrate.
        /// </summary>
        private int FixedBitrate
        {
            get { return 64; }
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Encoder()
            : this(new Format().Config)
        {
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Encoder(AudioConfig config)
            : base(new IceLink.Pcm.Format(config), new Format(config))
        {
            // Target and current are pinned to the same fixed value.
            TargetBitrate = FixedBitrate;
            Bitrate = FixedBitrate;
            _Codec = new Codec();
            // Must match the rate the Decoder builds its state with, or the two sides disagree on
            // the stream layout.
            _CodecState = new CodecState(64000);
        }

        /// <summary>
        /// Initializes a new instance of the object.
        /// </summary>
        public Encoder(IAudioOutput input)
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
            AudioBuffer localOutputBuffer = Encode(inputBuffer);
            if (localOutputBuffer != null)
            {
                frame.AddBuffer(localOutputBuffer);
                RaiseFrame(frame);
                // The pooled buffer is returned after raising. Consumers that keep the data must
                // copy it first.
                localOutputBuffer.Free();
            }
        }

        private AudioBuffer Encode(AudioBuffer inputBuffer)
        {

            DataBuffer inputDataBuffer = inputBuffer.DataBuffer;
            CodecState state = _CodecState;
            // Inverse of the Decoder's sizing. If BitsPerSample is 8, 640 input bytes give 640 * 8
            // / 8 / 4 = 160 bytes. Integer division drops a remainder, so 642 bytes also give 160.
            DataBuffer outputDataBuffer = DataBufferPool.Instance.Take(inputDataBuffer.Length * 8 / state.BitsPerSample / 4, OutputFormat.LittleEndian);
            _Codec.Encode(_CodecState, inputDataBuffer, outputDataBuffer);
            return new AudioBuffer(outputDataBuffer, OutputFormat);
        }

        protected override void DoDestroy()
        {            
        }
    }
}
