namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a base audio pipe which can passthrough audio buffers.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AudioPipe
        : MediaPipe<IAudioOutput, IAudioOutputCollection, IAudioInput, IAudioInputCollection, AudioPipe, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>,
        IAudioOutput, IAudioInput
    {
        double _Gain = 1.0;
        /// <summary>
        /// Gets or sets the gain factor. The gain can be set arbitrarily high, but low values will be clamped to 0. The default value is 1.0.
        /// </summary>
        public double Gain
        {
            get { return _Gain; }
            // Negative values become 0, and there is no upper limit.
            set { _Gain = MathAssistant.Max(value, 0); }
        }

        double _Volume = 1.0;
        /// <summary>
        /// Gets or sets the volume factor. The volume must be precisely between [0,1] inclusive. Use Gain to control gain instead. The default value is 1.0.
        /// </summary>
        public double Volume
        {
            get { return _Volume; }
            // Clamped to the range 0 to 1, for example 1.5 becomes 1.
            set { _Volume = MathAssistant.Min(MathAssistant.Max(value, 0), 1); }
        }

        /// <summary>
        /// Gets the config.
        /// </summary>
        public AudioConfig Config
        {
            get { return OutputConfig; }
        }

        /// <summary>
        /// Gets the input config.
        /// </summary>
        public AudioConfig InputConfig
        {
            get
            {
                var inputFormat = InputFormat;
                if (inputFormat != null)
                {
                    return inputFormat.Config;
                }
                return null;
            }
        }

        /// <summary>
        /// Gets the output config.
        /// </summary>
        public AudioConfig OutputConfig
        {
            get
            {
                var outputFormat = OutputFormat;
                if (outputFormat != null)
                {
                    return outputFormat.Config;
                }
                return null;
            }
        }

        /// <summary>
        /// Creates an audio pipe.
        /// </summary>
        /// <param name="outputFormat">Output format.</param>
        public AudioPipe(AudioFormat outputFormat)
            : base(null, outputFormat)
        {
        }

        /// <summary>
        /// Creates an audio pipe.
        /// </summary>
        /// <param name="inputFormat">Input format.</param>
        /// <param name="outputFormat">Output format.</param>
        public AudioPipe(AudioFormat inputFormat, AudioFormat outputFormat)
            : base(inputFormat, outputFormat)
        {
        }

        protected override AudioFrame CreateFrame(AudioBuffer buffer)
        {
            return new AudioFrame(-1, buffer);
        }

        protected override IAudioOutputCollection CreateOutputCollection(IAudioInput input)
        {
            return new IAudioOutputCollection(input);
        }

        protected override IAudioInputCollection CreateInputCollection(IAudioOutput output)
        {
            return new IAudioInputCollection(output);
        }

        public override bool ProcessFrame(AudioFrame frame)
        {
            // Throws if InputFormat is null, so a pipe created with only an output format must not
            // receive frames.
            if (InputFormat.IsPcm)
            {
                var buffer = frame.GetBuffer(AudioFormat.PcmName);
                if (buffer != null && Gain != 1.0)
                {
                    // The gain changes the frame's buffer in place, so anything else holding this
                    // frame sees the scaled samples.
                    buffer.ApplyGain(Gain);
                }
            }

            return base.ProcessFrame(frame);
        }

        protected override void RaiseFrame(AudioFrame frame)
        {
            if (OutputFormat.IsPcm)
            {
                var buffer = frame.GetBuffer(AudioFormat.PcmName);
                if (buffer != null && Volume != 1.0)
                {
                    // Volume is applied on output after gain was applied on input, so the two
                    // multiply, for example a gain of 2 and a volume of 0.5 give 1.
                    buffer.ApplyGain(Volume);
                }
            }

            base.RaiseFrame(frame);
        }
    }
}
