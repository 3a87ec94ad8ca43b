using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Pcma
{
    using Pcm = VALMEBEX.IceLink.Pcm;

    /// <summary>
    /// Represents an audio decoder for G.711a.
    /// </summary>
    [ComVisible(true)]
    public class Decoder : AudioDecoder
    {
        #region Label

        /// <summary>
        /// Gets a friendly label for the pipeline component.
        /// </summary>
        public override string Label
        {
            get
            {
                return "PCMA (G.711a) Decoder";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Create a new instance of the <see cref="Decoder" /> class.
        /// </summary>
        public Decoder()
            : this(new Format().Config)
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Decoder" /> class.
        /// </summary>
        /// <param name="config">Format information.</param>
        public Decoder(AudioConfig config)
            : base(new Format(config), new Pcm.Format(config))
        { }

        /// <summary>
        /// Create a new instance of the <see cref="Decoder" /> class.
        /// </summary>
        /// <param name="input">An audio input.</param>
        public Decoder(IAudioOutput input)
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
            // decode
            AudioBuffer outputBuffer = Decode(inputBuffer);

            // notify
            if (outputBuffer != null)
            {
                frame.AddBuffer(outputBuffer);
                RaiseFrame(frame);
                // The buffer is freed right after RaiseFrame, so listeners must copy anything they
                // keep.
                outputBuffer.Free();
            }
        }

        private AudioBuffer Decode(AudioBuffer inputBuffer)
        {
            // get variables
            DataBuffer inputData = inputBuffer.DataBuffer;
            // Each A-law byte becomes one 16-bit sample, doubling the length. For example, 160
            // bytes become 320 bytes.
            DataBuffer outputData = DataBufferPool.Instance.Take(inputData.Length * 2, OutputFormat.LittleEndian);

            // decompress
            int i = 0;
            int j = 0;
            // i steps one input byte at a time and j steps two output bytes at a time. An empty
            // input gives an empty output.
            for (; i < inputData.Length; i++, j += 2)
            {
                outputData.Write16(Codec.Decompress(inputData.Read8(i)), j);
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
