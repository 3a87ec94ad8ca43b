using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A sound utility class.
    /// </summary>
    [ComVisible(true)]
    public class SoundUtility
    {
        private static ILog _Log = Log.GetLogger(typeof(SoundUtility));

        /// <summary>
        /// Converts a short (i.e. 16-bit PCM) value to a float (i.e. 32-bit PCM) value.
        /// </summary>
        /// <param name="value">The input value.</param>
        public static float FloatFromShort(short value)
        {
            // Dividing by 32768 rather than 32767 maps the full short range onto [-1, 1), so
            // short.MinValue gives exactly -1 and short.MaxValue gives about 0.99997. The clamps
            // below never trigger for a short input.
            float output = 1f * value / (short.MaxValue + 1);
            if (output > 1f)
            {
                output = 1f;
            }
            if (output < -1f)
            {
                output = -1f;
            }
            return output;
        }

        /// <summary>
        /// Converts a float (i.e. 32-bit PCM) value to a short (i.e. 16-bit PCM) value.
        /// </summary>
        /// <param name="value">The input value.</param>
        public static short ShortFromFloat(float value)
        {
            // This scales by 32768 to match FloatFromShort, so 1.0 becomes 32768. That is out of
            // range and gets clamped to 32767 below. -1.0 becomes -32768 and fits.
            value *= short.MaxValue + 1;
            // The clamp has to happen before the cast, because a float outside the short range
            // cast to short does not saturate.
            if (value > short.MaxValue)
            {
                value = short.MaxValue;
            }
            if (value < short.MinValue)
            {
                value = short.MinValue;
            }
            // The cast truncates toward zero, so 0.5 / 32768 becomes 0 and does not round up to 1.
            return (short)value;
        }

        /// <summary>
        /// Reads a 16-bit PCM value from a sound buffer.
        /// </summary>
        /// <param name="input">The input buffer.</param>
        /// <param name="index">The input index.</param>
        public static short ReadPcmShort(byte[] input, int index)
        {
            // The value is little-endian: the low byte is at index and the high byte at index + 1.
            // For example, bytes 0x34, 0x12 give 0x1234. The caller must make sure index + 1 is
            // inside the buffer.
            return (short)((input[index] | ((short)input[index + 1] << 8)));
        }

        /// <summary>
        /// Writes a 16-bit PCM value to a sound buffer.
        /// </summary>
        /// <param name="input">The input 16-bit PCM value.</param>
        /// <param name="output">The output buffer.</param>
        /// <param name="index">The output index.</param>
        public static void WritePcmShort(short input, byte[] output, int index)
        {
            // This writes little-endian to match ReadPcmShort. The arithmetic shift on a negative
            // short still leaves the correct high byte once it is masked.
            output[index] = (byte)(input & 0xFF);
            output[index + 1] = (byte)((input >> 8) & 0xFF);
        }

        /// <summary>
        /// Converts a sound buffer between channel counts.
        /// </summary>
        /// <param name="input">The input buffer.</param>
        /// <param name="inputChannelCount">The input channel count.</param>
        /// <param name="output">The output buffer.</param>
        /// <param name="outputChannelCount">The output channel count.</param>
        public static DataBuffer ConvertChannelCount(DataBuffer input, int inputChannelCount, DataBuffer output, int outputChannelCount)
        {
            // When the counts match, the input itself is returned and output is left untouched, so
            // callers must not assume their output buffer was filled.
            if (inputChannelCount == outputChannelCount)
            {
                return input;
            }

            int bytesPerSample = 2;

            int inputFrameLength = inputChannelCount * bytesPerSample;
            int outputFrameLength = outputChannelCount * bytesPerSample;
            // A partial trailing frame would shift every channel after it, so the whole conversion
            // is refused and null is returned.
            if (input.Length % inputFrameLength != 0)
            {
                _Log.Error(string.Format("Cannot convert channel count from {0} to {1} as the input buffer length {2} is not evenly divisible by the input frame length {3}.",
                    inputChannelCount.ToString(), outputChannelCount.ToString(), input.Length.ToString(), inputFrameLength.ToString()));
                return null;
            }
            // The output length is only checked for whole frames. It is not checked against
            // frameCount, so the caller must size it with CalculateOutputLengthForChannelCount.
            if (output.Length % outputFrameLength != 0)
            {
                _Log.Error(string.Format("Cannot convert channel count from {0} to {1} as the output buffer length {2} is not evenly divisible by the output frame length {3}.",
                    inputChannelCount.ToString(), outputChannelCount.ToString(), output.Length.ToString(), outputFrameLength.ToString()));
                return null;
            }

            // Only integer ratios are supported. For example, 4 to 2 and 1 to 2 are allowed, but 3
            // to 2 is rejected.
            if ((inputChannelCount > outputChannelCount && inputChannelCount % outputChannelCount != 0) ||
                (outputChannelCount > inputChannelCount && outputChannelCount % inputChannelCount != 0))
            {
                _Log.Error(string.Format("Cannot convert channel count from {0} to {1} as they are not evenly divisible.", 
                    inputChannelCount.ToString(), outputChannelCount.ToString()));
                return null;
            }

            // These arrays are reused for every frame. An int holds the sum of several 16-bit
            // samples without overflow.
            int[] inputSamples = new int[inputChannelCount];
            int[] outputSamples = new int[outputChannelCount];

            int frameCount = input.Length / inputFrameLength;
            int inputFrameIndex = 0;
            int outputFrameIndex = 0;
            for (int i = 0; i < frameCount; i++)
            {
                for (int j = 0; j < inputChannelCount; j++)
                {
                    inputSamples[j] = input.Read16Signed(inputFrameIndex);
                    inputFrameIndex += bytesPerSample;
                }

                // Downmix: each group of adjacent input channels is averaged into one output
                // channel. With 4 to 2, channels 0 and 1 become output 0, and 2 and 3 become
                // output 1. Integer division truncates toward zero.
                if (inputChannelCount > outputChannelCount)
                {
                    int inputChannelRatio = inputChannelCount / outputChannelCount;
                    int inputSampleIndex = 0;
                    for (int j = 0; j < outputSamples.Length; j++)
                    {
                        int sampleSum = 0;
                        for (int k = 0; k < inputChannelRatio; k++)
                        {
                            sampleSum += inputSamples[inputSampleIndex++];
                        }
                        outputSamples[j] = sampleSum / inputChannelRatio;
                    }
                }
                else if (outputChannelCount > inputChannelCount)
                {
                    int outputChannelRatio = outputChannelCount / inputChannelCount;
                    int outputSampleIndex = 0;
                    for (int j = 0; j < inputSamples.Length; j++)
                    {
                        int sample = inputSamples[j];
                        for (int k = 0; k < outputChannelRatio; k++)
                        {
                            outputSamples[outputSampleIndex++] = sample;
                        }
                    }
                }

                for (int j = 0; j < outputChannelCount; j++)
                {
                    output.Write16(outputSamples[j], outputFrameIndex);
                    outputFrameIndex += bytesPerSample;
                }
            }

            return output;
        }

        /// <summary>
        /// Calculates the output buffer length for a conversion between channel counts.
        /// </summary>
        /// <param name="inputLength">The length of the input buffer in bytes.</param>
        /// <param name="inputChannelCount">The input channel count.</param>
        /// <param name="outputChannelCount">The output channel count.</param>
        public static int CalculateOutputLengthForChannelCount(int inputLength, int inputChannelCount, int outputChannelCount)
        {
            // This is the byte-length scaling for ConvertChannelCount. For example, 960 bytes of
            // mono becomes 1920 bytes of stereo. Multiplying first keeps precision but can
            // overflow int for very large lengths.
            return (inputLength * outputChannelCount) / inputChannelCount;
        }

        /// <summary>
        /// Converts a mono sound buffer to stereo.
        /// </summary>
        /// <param name="mono">The mono input buffer.</param>
        /// <param name="stereo">The stereo output buffer.</param>
        public static DataBuffer MonoToStereo(DataBuffer mono, DataBuffer stereo)
        {
            return ConvertChannelCount(mono, 1, stereo, 2);
        }

        /// <summary>
        /// Converts a stereo sound buffer to mono.
        /// </summary>
        /// <param name="stereo">The stereo input buffer.</param>
        /// <param name="mono">The mono output buffer.</param>
        public static DataBuffer StereoToMono(DataBuffer stereo, DataBuffer mono)
        {
            return ConvertChannelCount(stereo, 2, mono, 1);
        }

        /// <summary>
        /// Calculates the length of a data buffer given a duration and audio configuration.
        /// Note that the result will be cast to an integer and may not be fully precise.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="config">The audio configuration.</param>
        public static int CalculateDataLength(int duration, AudioConfig config)
        {
            return CalculateDataLength(duration, config.ClockRate, config.ChannelCount);
        }

        /// <summary>
        /// Calculates the length of a data buffer given a duration and audio configuration.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="config">The audio configuration.</param>
        public static int CalculateDataLengthPrecise(double duration, AudioConfig config)
        {
            return CalculateDataLengthPrecise(duration, config.ClockRate, config.ChannelCount);
        }

        /// <summary>
        /// Calculates the length of a data buffer of 32-bit PCM (float) data given a duration and audio configuration.
        /// Note that the result will be cast to an integer and may not be fully precise.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="config">The audio configuration.</param>
        public static int CalculateDataLengthFloat(int duration, AudioConfig config)
        {
            return CalculateDataLengthFloat(duration, config.ClockRate, config.ChannelCount);
        }

        /// <summary>
        /// Calculates the length of a data buffer of 32-bit PCM (float) data given a duration and audio configuration.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="config">The audio configuration.</param>
        public static int CalculateDataLengthFloatPrecise(double duration, AudioConfig config)
        {
            return CalculateDataLengthFloatPrecise(duration, config.ClockRate, config.ChannelCount);
        }

        /// <summary>
        /// Calculates the length of a data buffer given a duration, clock rate and channel count.
        /// Note that the result will be cast to an integer and may not be fully precise.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDataLength(int duration, int clockRate, int channelCount)
        {
            // Two bytes per sample means 16-bit PCM.
            return CalculateDataLength(duration, clockRate, channelCount, 2);
        }

        /// <summary>
        /// Calculates the length of a data buffer given a duration, clock rate and channel count.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDataLengthPrecise(double duration, int clockRate, int channelCount)
        {
            return CalculateDataLengthPrecise(duration, clockRate, channelCount, 2);
        }

        /// <summary>
        /// Calculates the length of a data buffer of 32-bit PCM (float) data given a duration, clock rate and channel count.
        /// Note that the result will be cast to an integer and may not be fully precise.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDataLengthFloat(int duration, int clockRate, int channelCount)
        {
            // Four bytes per sample means 32-bit float PCM.
            return CalculateDataLength(duration, clockRate, channelCount, 4);
        }

        /// <summary>
        /// Calculates the length of a data buffer of 32-bit PCM (float) data given a duration, clock rate and channel count.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDataLengthFloatPrecise(double duration, int clockRate, int channelCount)
        {
            return CalculateDataLengthPrecise(duration, clockRate, channelCount, 4);
        }

        private static int CalculateDataLength(int duration, int clockRate, int channelCount, int bytesPerSample)
        {
            // The whole product is formed in int before dividing by 1000. For example, 20 ms at
            // 48000 Hz stereo 16-bit gives 20*48000*2*2/1000 = 3840 bytes. Large durations can
            // overflow.
            return (duration * clockRate * channelCount * bytesPerSample) / 1000;
        }

        private static int CalculateDataLengthPrecise(double duration, int clockRate, int channelCount, int bytesPerSample)
        {
            // Doing the arithmetic in double avoids the int overflow of the integer version, and
            // the result is truncated only at the end. For example, 2.5 ms at 44100 Hz mono 16-bit
            // gives 220.5, which becomes 220.
            return (int)(duration * clockRate * channelCount * bytesPerSample / 1000d);
        }

        /// <summary>
        /// Calculates the duration of a data buffer given a length and audio configuration.
        /// </summary>
        /// <param name="dataLength">The data length in bytes.</param>
        /// <param name="config">The audio configuration.</param>
        public static int CalculateDuration(int dataLength, AudioConfig config)
        {
            return CalculateDuration(dataLength, config.ClockRate, config.ChannelCount);
        }

        /// <summary>
        /// Calculates the duration of a data buffer of 32-bit PCM (float) data given a length and audio configuration.
        /// </summary>
        /// <param name="dataLength">The data length in bytes.</param>
        /// <param name="config">The audio configuration.</param>
        public static int CalculateDurationFloat(int dataLength, AudioConfig config)
        {
            return CalculateDurationFloat(dataLength, config.ClockRate, config.ChannelCount);
        }

        /// <summary>
        /// Calculates the duration of a data buffer given a length, clock rate and channel count.
        /// </summary>
        /// <param name="dataLength">The data length in bytes.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDuration(int dataLength, int clockRate, int channelCount)
        {
            return CalculateDuration(dataLength, clockRate, channelCount, 2);
        }

        /// <summary>
        /// Calculates the duration of a data buffer of 32-bit PCM (float) data given a length, clock rate and channel count.
        /// </summary>
        /// <param name="dataLength">The data length in bytes.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDurationFloat(int dataLength, int clockRate, int channelCount)
        {
            return CalculateDuration(dataLength, clockRate, channelCount, 4);
        }

        private static int CalculateDuration(int dataLength, int clockRate, int channelCount, int bytesPerSample)
        {
            // This is the inverse of CalculateDataLength and truncates to whole milliseconds. For
            // example, 3840 bytes at 48000 Hz stereo 16-bit gives 20 ms. A zero clock rate or
            // channel count throws DivideByZeroException.
            return (1000 * dataLength) / (clockRate * channelCount * bytesPerSample);
        }

        /// <summary>
        /// Calculates the difference in RTP timestamps between a duration and a clock rate.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        public static int CalculateTimestampDeltaFromDuration(int duration, int clockRate)
        {
            // The RTP timestamp advances by one per sample per channel group, so 20 ms at 48000 Hz
            // gives 960.
            return (duration * clockRate) / Constants.MillisecondsPerSecond;
        }

        /// <summary>
        /// Calculates the difference in duration between an RTP timestamp and a clock rate.
        /// </summary>
        /// <param name="timestampDelta">The RTP timestamp difference.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        public static int CalculateDurationFromTimestampDelta(int timestampDelta, int clockRate)
        {
            // The result truncates. For example, 100 ticks at 48000 Hz gives 2 ms, not 2.08.
            return (timestampDelta * Constants.MillisecondsPerSecond) / clockRate;
        }

        /// <summary>
        /// Calculates the difference in system timestamps between a duration.
        /// </summary>
        /// <param name="duration">The duration in milliseconds.</param>
        public static int CalculateSystemTimestampDeltaFromDuration(int duration)
        {
            return duration * Constants.TicksPerMillisecond;
        }

        /// <summary>
        /// Calculates the difference in duration between an system timestamp.
        /// </summary>
        /// <param name="systemTimestampDelta">The system timestamp difference.</param>
        public static int CalculateDurationFromSystemTimestampDelta(int systemTimestampDelta)
        {
            return systemTimestampDelta / Constants.TicksPerMillisecond;
        }

        /// <summary>
        /// Calculates the difference in RTP timestamps between a data length derived from an audio configuration.
        /// </summary>
        /// <param name="dataLength">The data length.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateTimestampDeltaFromDataLength(int dataLength, int channelCount)
        {
            return CalculateTimestampDeltaFromDataLength(dataLength, channelCount, 2);
        }

        /// <summary>
        /// Calculates the difference in RTP timestamps between a data length derived from an audio configuration.
        /// </summary>
        /// <param name="dataLength">The data length.</param>
        /// <param name="channelCount">The channel count.</param>
        /// <param name="bytesPerSample">The bytes per sample.</param>
        public static int CalculateTimestampDeltaFromDataLength(int dataLength, int channelCount, int bytesPerSample)
        {
            // The result counts sample frames, not bytes. For example, 3840 bytes of stereo 16-bit
            // gives 960.
            return dataLength / (channelCount * bytesPerSample);
        }

        /// <summary>
        /// Calculates the difference in data length derived from an audio configuration between an RTP timestamp delta.
        /// </summary>
        /// <param name="timestampDelta">The RTP timestamp difference.</param>
        /// <param name="channelCount">The channel count.</param>
        public static int CalculateDataLengthFromTimestampDelta(int timestampDelta, int channelCount)
        {
            return CalculateDataLengthFromTimestampDelta(timestampDelta, channelCount, 2);
        }

        /// <summary>
        /// Calculates the difference in data length derived from an audio configuration between an RTP timestamp delta.
        /// </summary>
        /// <param name="timestampDelta">The RTP timestamp difference.</param>
        /// <param name="channelCount">The channel count.</param>
        /// <param name="bytesPerSample">The bytes per sample.</param>
        public static int CalculateDataLengthFromTimestampDelta(int timestampDelta, int channelCount, int bytesPerSample)
        {
            // This is the inverse of CalculateTimestampDeltaFromDataLength, so 960 with stereo
            // 16-bit gives 3840 bytes.
            return timestampDelta * channelCount * bytesPerSample;
        }

        /// <summary>
        /// Converts an RTP timestamp delta to a system timestamp delta given a clock rate.
        /// </summary>
        /// <param name="timestampDelta">The RTP timestamp delta.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        public static long CalculateSystemTimestampDeltaFromTimestampDelta(long timestampDelta, int clockRate)
        {
            // Using long keeps timestampDelta * TicksPerSecond from overflowing the way the int
            // variants can.
            return (timestampDelta * Constants.TicksPerSecond) / clockRate;
        }

        /// <summary>
        /// Converts a system timestamp delta to an RTP timestamp delta given a clock rate.
        /// </summary>
        /// <param name="systemTimestampDelta">The system timestamp delta.</param>
        /// <param name="clockRate">The clock rate in Hertz.</param>
        public static long CalculateTimestampDeltaFromSystemTimestampDelta(long systemTimestampDelta, int clockRate)
        {
            // The result truncates toward zero, so sub-sample remainders are lost on each
            // conversion.
            return (systemTimestampDelta * clockRate) / Constants.TicksPerSecond;
        }
    }
}
