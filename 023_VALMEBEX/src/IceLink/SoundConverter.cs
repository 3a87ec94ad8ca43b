using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Converts the clock rate and/or channel count of PCM audio frames.
    /// </summary>
    [ComVisible(true)]
    public class SoundConverter : AudioPipe
    {
        /// <summary>
        /// The resampler is created lazily with the first input and output clock rates it sees. It
        /// is not rebuilt if the input rate later changes.
        /// </summary>
        private Resampler _Resampler;

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <value>The label.</value>
        public override string Label { get { return "Sound Converter"; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundConverter" /> class using the specified output configuration.
        /// </summary>
        /// <param name="outputConfig">The output audio configuration.</param>
        public SoundConverter(AudioConfig outputConfig)
            : base(new VALMEBEX.IceLink.Pcm.Format(outputConfig))
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundConverter" /> class using the specified input and output configurations.
        /// </summary>
        /// <param name="inputConfig">The input audio configuration.</param>
        /// <param name="outputConfig">The output audio configuration.</param>
        public SoundConverter(AudioConfig inputConfig, AudioConfig outputConfig)
            : base(new VALMEBEX.IceLink.Pcm.Format(inputConfig), new VALMEBEX.IceLink.Pcm.Format(outputConfig))
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundConverter" /> class using the specified input and output.
        /// </summary>
        /// <param name="input">The input.</param>
        /// <param name="outputConfig">The output audio configuration.</param>
        public SoundConverter(IAudioOutput input, AudioConfig outputConfig)
            : this(input.Config, outputConfig)
        {
            AddInput(input);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundConverter" /> class using the specified inputs and output.
        /// </summary>
        /// <param name="inputs">The inputs.</param>
        /// <param name="outputConfig">The output audio configuration.</param>
        public SoundConverter(IAudioOutput[] inputs, AudioConfig outputConfig)
            : this(inputs[0].Config, outputConfig)
        {
            AddInputs(inputs);
        }

        /// <summary>
        /// Processes the frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            var dataBuffer = inputBuffer.DataBuffer;
            var format = inputBuffer.Format;
            var copiedBuffer = false;

            // Compatible buffers are passed on unchanged and no pooled buffer is taken.
            if (!format.IsCompatible(OutputFormat))
            {
                var convertedFormat = false;

                var inputClockRate = inputBuffer.Format.ClockRate;
                var inputChannelCount = inputBuffer.Format.ChannelCount;

                var outputClockRate = OutputFormat.ClockRate;
                var outputChannelCount = OutputFormat.ChannelCount;

                // Channel conversion runs before resampling, so the resampler works on data that
                // already has the output channel count.
                if (inputChannelCount != outputChannelCount)
                {
                    var buffer = DataBufferPool.Instance.Take(SoundUtility.CalculateOutputLengthForChannelCount(dataBuffer.Length, inputChannelCount, outputChannelCount), dataBuffer.LittleEndian);
                    SoundUtility.ConvertChannelCount(dataBuffer, inputChannelCount, buffer, outputChannelCount);
                    // At this step copiedBuffer is always false. The check mirrors the resampling
                    // step, where the input may already be a pooled copy.
                    if (copiedBuffer)
                    {
                        dataBuffer.Free();
                    }
                    dataBuffer = buffer;
                    copiedBuffer = true;

                    format = format.Clone();
                    format.ChannelCount = outputChannelCount;
                    convertedFormat = true;
                }

                if (inputClockRate != outputClockRate)
                {
                    if (_Resampler == null)
                    {
                        _Resampler = new Resampler(inputClockRate, outputClockRate);
                    }
                    var buffer = DataBufferPool.Instance.Take(_Resampler.GetOutputLength(dataBuffer), dataBuffer.LittleEndian);
                    // On failure the new pooled buffer is returned before throwing. An earlier
                    // channel-converted buffer is not freed on this path.
                    if (!_Resampler.Resample(dataBuffer, buffer))
                    {
                        buffer.Free();
                        throw new Exception(string.Format("Could not convert audio buffer clock rate from {0} to {1}.", inputClockRate.ToString(), outputClockRate.ToString()));
                    }
                    if (copiedBuffer)
                    {
                        dataBuffer.Free();
                    }
                    dataBuffer = buffer;
                    copiedBuffer = true;

                    format = format.Clone();
                    format.ClockRate = outputClockRate;
                    convertedFormat = true;
                }

                if (convertedFormat)
                {
                    // The converted buffer is added to the frame before raising it, so downstream
                    // stages can find the output format.
                    frame.AddBuffer(new AudioBuffer(dataBuffer, format));
                }
            }

            RaiseFrame(frame);

            // The pooled buffer is returned only after RaiseFrame has returned. Downstream stages
            // must copy any data they keep.
            if (copiedBuffer)
            {
                dataBuffer.Free();
            }
        }

        /// <summary>
        /// Disposes any internal resources.
        /// </summary>
        protected override void DoDestroy()
        {
        }
    }
}
