using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcmu
{
    /// <summary>
    /// Represents an audio encoder for G.711u.
    /// </summary>
    [ComVisible(true)]
    public class Encoder : AudioEncoder
    {
        #region Constants/Static

        private const int _CompressionRatio = 2;
        private const int _BitsPerByte = 8;
        private const int _BitsPerKilobit = 1000;

        #endregion

        #region Label

        /// <summary>
        /// Gets a friendly label for the pipeline component.
        /// </summary>
        public override string Label
        {
            get
            {
                return "PCMU (G.711u) Encoder";
            }
        }

        #endregion

        #region Bitrate

        /// <summary>
        /// Gets the minimum codec bitrate.
        /// </summary>
        public override int MinCodecBitrate
        {
            get
            {
                return FixedBitrate;
            }
        }

        /// <summary>
        /// Gets the maximum codec bitrate.
        /// </summary>
        public override int MaxCodecBitrate
        {
            get
            {
                return FixedBitrate;
            }
        }

        private int FixedBitrate
        {
            get
            {
                // Two bytes per PCM sample halved by the 2:1 compression, in kbps. For example,
                // 8000 Hz × 1 channel × 2 × 8 / 2 / 1000 = 64. Integer division rounds down.
                return Config.ClockRate * Config.ChannelCount * 2 * _BitsPerByte / _CompressionRatio / _BitsPerKilobit;
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Create a new instance of the <see cref="Encoder" /> class.
        /// </summary>
        public Encoder()
            : this(new Pcmu.Format().Config)
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Encoder" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Encoder(AudioConfig config)
            : base(new VALMEBEX.IceLink.Pcm.Format(config), new VALMEBEX.IceLink.Pcmu.Format(config))
        {
            // Min, max, target and current bitrate are all the same fixed value, so bitrate
            // adaptation has no room to move.
            TargetBitrate = FixedBitrate;
            Bitrate = FixedBitrate;
        }

        /// <summary>
        /// Create a new instance of the <see cref="Encoder" /> class.
        /// </summary>
        /// <param name="input">An audio input.</param>
        public Encoder(IAudioOutput input)
            : this(input.Config)
        {
            AddInput(input);
        }

        #endregion

        #region Audio Stream

        /// <summary>
        /// Process an input frame. Notify any listeners of the result.
        /// </summary>
        /// <param name="frame">The input frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            // encode
            AudioBuffer outputBuffer = Encode(inputBuffer);

            // notify
            if (outputBuffer != null)
            {
                frame.AddBuffer(outputBuffer);
                RaiseFrame(frame);
                // The output buffer is freed after listeners run, so listeners must not hold on to
                // it.
                outputBuffer.Free();
            }
        }

        private AudioBuffer Encode(AudioBuffer inputBuffer)
        {
            // get variables
            DataBuffer inputData = inputBuffer.DataBuffer;
            // Two PCM bytes become one output byte. An odd trailing byte is dropped, for example
            // 321 bytes in gives 160 bytes out.
            DataBuffer outputData = DataBufferPool.Instance.Take(inputData.Length / 2, OutputFormat.LittleEndian);

            // compress
            int i = 0;
            int j = 0;
            // The loop is bounded by the output length, so reading j and j+1 stays inside the
            // input.
            for (; i < outputData.Length; i++, j += 2)
            {
                outputData.Write8(Codec.Compress(inputData.Read16(j)), i);
            }

            // return
            return new AudioBuffer(outputData, OutputFormat);
        }

        /// <summary>
        /// Release resources.
        /// </summary>
        protected override void DoDestroy()
        {
        }

        #endregion
    }
}
