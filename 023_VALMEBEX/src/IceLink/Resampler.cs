using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a resampler capable of converting between different clock rates.
    /// </summary>
    [ComVisible(true)]
    public class Resampler
    {
        #region Constants

        /// <summary>
        /// Samples are 16-bit little-endian PCM, so every sample index is doubled to get a byte
        /// index.
        /// </summary>
        private const int SAMPLE_LENGTH = 2; // in bytes
        /// <summary>
        /// Number of filter table entries per input sample; the impulse response is stepped through
        /// in strides of this size.
        /// </summary>
        private const int Npc = 4096;
        /// <summary>
        /// Stops the Bessel series once a term falls below this fraction of the running sum.
        /// </summary>
        private const double EpsilonZero = 1e-21;

        #endregion

        #region Fields

        private float[] ImpulseResponse;
        private float[] ImpulseResponseDeltas;
        private float LowpassScale;
        private int LowpassOrder;

        private int WingLength;

        private double FactorMin;
        private double FactorMax;

        private int InputSize;
        private byte[] Input;
        private int InputPosition;
        private int InputRead;
        /// <summary>
        /// Samples kept before the read point so the filter has history on both sides; it equals
        /// the output delay in input samples.
        /// </summary>
        private int InputOffset; // controls signal delay

        private byte[] Output;
        private int OutputPosition;

        /// <summary>
        /// Fractional input position of the next output sample, measured in input samples from the
        /// start of Input.
        /// </summary>
        private double Time;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the resampling factor.
        /// </summary>
        public double Factor { get; private set; }

        /// <summary>
        /// Gets or sets the default low pass order. Reduce this value for faster resampling at the expense of higher signal degradation. Set this value to zero for a device-specific default.
        /// </summary>
        public static int DefaultLowPassOrder { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new resampler instance.
        /// </summary>
        /// <param name="sourceClockRate">The source clock rate.</param>
        /// <param name="targetClockRate">The target clock rate.</param>
        public Resampler(int sourceClockRate, int targetClockRate)
            : this((double)targetClockRate / (double)sourceClockRate)
        {
        }

        /// <summary>
        /// Creates a new resampler instance with a fixed factor.
        /// </summary>
        /// <param name="factor">The resampling factor.</param>
        public Resampler(double factor)
        {
            // set factor
            Factor = factor;
            // Min and max are both the single factor, so the range checks below only reject
            // non-positive values.
            var debug = false;
            var factorMin = factor;
            var factorMax = factor;

            // sanity check min/max
            if (factorMin <= 0 || factorMax <= 0)
            {
                throw new Exception("Mininum and maximum factor must be positive.");
            }
            if (factorMax < factorMin)
            {
                throw new Exception("Mininum factor must be less than maximum factor.");
            }

            // store min/max factors
            FactorMin = factorMin;
            FactorMax = factorMax;

            // initialize resampling parameters
            LowpassOrder = (DefaultLowPassOrder > 0) ? DefaultLowPassOrder : ((debug) ? 35 : (Platform.Instance.IsMobile ? 5 : 11));
            LowpassScale = 1;
            // Half the filter length in table entries; for order 11 this is 4096 * 10 / 2 = 20480.
            WingLength = (Npc * (LowpassOrder - 1)) / 2;

            // design filter
            var bandwidthPercent = 90d / 100d; // inverse of 20 log_10 (power) for first zero crossing of stop band (1.0 is sharpest, more delay, less aliasing)
            var noise = 6d; // dB of noise attenuation in stop band (higher is quieter, more delay)
            var lowpassFilterLength = WingLength;
            var lowpassFilter = new double[lowpassFilterLength];
            // The cutoff is 0.45 of the sample rate and the noise value is passed as the Kaiser
            // window beta.
            LowpassFilter(lowpassFilter, lowpassFilterLength, 0.5 * bandwidthPercent, noise, Npc);

            // copy impulse response
            ImpulseResponse = new float[WingLength];
            ImpulseResponseDeltas = new float[WingLength];
            var i = 0;
            for (i = 0; i < WingLength; i++)
            {
                ImpulseResponse[i] = (float)lowpassFilter[i];
            }
            for (i = 0; i < (WingLength - 1); i++)
            {
                // Stored differences let the inner loops interpolate between neighbouring table
                // entries.
                ImpulseResponseDeltas[i] = ImpulseResponse[i + 1] - ImpulseResponse[i];
            }
            // The last delta falls to zero beyond the end of the table.
            ImpulseResponseDeltas[WingLength - 1] = -ImpulseResponse[WingLength - 1];

            // initialize input buffer
            var sampleCountMinFactor = ((LowpassOrder + 1) / 2.0) * MathAssistant.Max(1, 1 / factorMin) + 10;
            var sampleCountMaxFactor = ((LowpassOrder + 1) / 2.0) * MathAssistant.Max(1, 1 / factorMax) + 10;
            InputOffset = (int)MathAssistant.Max(sampleCountMinFactor, sampleCountMaxFactor);
            // At least Npc samples, so small filters still accept sizeable batches before
            // shifting.
            InputSize = MathAssistant.Max(2 * InputOffset + 10, Npc);
            // Extra InputOffset samples leave room for the zero padding written after the last
            // batch.
            Input = new byte[(InputSize + InputOffset) * SAMPLE_LENGTH];
            InputPosition = InputOffset;
            InputRead = InputOffset;

            // initialize output buffer
            var outputSampleCount = (int)(InputSize * factorMax + 2);
            Output = new byte[outputSampleCount * SAMPLE_LENGTH];
            OutputPosition = 0;

            // this initializes time so that any output before InputOffset is skipped, resulting in a time delay
            Time = InputOffset;
        }

        #endregion

        #region Functions

        #region GetOutputLength

        /// <summary>
        /// Calculates the required output length based on an input buffer and the resampling factor.
        /// </summary>
        /// <param name="input">The input buffer.</param>
        /// <returns>The output length, in bytes.</returns>
        public int GetOutputLength(DataBuffer input)
        {
            // Byte length times factor, truncated; for example, 960 bytes at factor 0.5 gives 480
            // bytes.
            return (int)(input.Length * Factor);
        }

        #endregion

        #region Resample

        /// <summary>
        /// Resamples an input buffer and writes it into an output buffer.
        /// </summary>
        /// <param name="input">The input buffer.</param>
        /// <param name="output">The output buffer.</param>
        /// <returns>True if the input buffer was fully read. Note that there may be insufficient room remaining in the output buffer even if this function returns true.</returns>
        /// <exception cref="Exception">Thrown when the output buffer is too small, relative to the resampling factor, to accommodate the input buffer.</exception>
        public bool Resample(DataBuffer input, DataBuffer output)
        {
            return Resample(input, output, true);
        }

        /// <summary>
        /// Resamples an input buffer and writes it into an output buffer.
        /// </summary>
        /// <param name="input">The input buffer.</param>
        /// <param name="output">The output buffer.</param>
        /// <param name="lastBatch">True if this is the last batch of input.</param>
        /// <returns>True if the input buffer was fully read. Note that there may be insufficient room remaining in the output buffer even if this function returns true.</returns>
        /// <exception cref="Exception">Thrown when the output buffer is too small, relative to the resampling factor, to accommodate the input buffer.</exception>
        public bool Resample(DataBuffer input, DataBuffer output, bool lastBatch)
        {
            // The output must be exactly the computed length, so callers should size it with
            // GetOutputLength.
            if (output.Length != GetOutputLength(input))
            {
                throw new Exception("Invalid output length.");
            }

            // Index and length are turned into sample counts; an odd byte count drops its last
            // byte.
            var inputOffsetInSamples = input.Index / SAMPLE_LENGTH;
            var inputLengthInSamples = input.Length / SAMPLE_LENGTH;
            var outputOffsetInSamples = output.Index / SAMPLE_LENGTH;
            var outputLengthInSamples = output.Length / SAMPLE_LENGTH;

            return Resample(input.Data, inputOffsetInSamples, inputLengthInSamples, output.Data, outputOffsetInSamples, outputLengthInSamples, lastBatch);
        }

        #endregion

        #region Resample2

        private bool Resample(byte[] input, int inputSampleIndex, int inputSampleCount, byte[] output, int outputSampleIndex, int outputSampleCount, bool lastBatch)
        {
            // localize factor
            var factor = Factor;

            // resample safety check
            if (factor < FactorMin || factor > FactorMax)
            {
                throw new Exception("Factor must be between minimum and maximum factors.");
            }


            // localize indices
            var inputIndex = inputSampleIndex;
            var outputIndex = outputSampleIndex;

            // localize response
            var impulseResponse = ImpulseResponse;
            var impulseResponseDeltas = ImpulseResponseDeltas;
            var lowPassScale = LowpassScale;
            var wingLength = WingLength;

            /* boolean for interpolation */
            bool interpolate = false;

            // initialize resampled input/output lengths
            var resampledInputSampleCount = 0;
            var resampledOutputSampleCount = 0;

            // copy last samples into output
            if (OutputPosition != 0 && (outputSampleCount - resampledOutputSampleCount) > 0)
            {
                var outputLen = MathAssistant.Min(outputSampleCount - resampledOutputSampleCount, OutputPosition);
                BitAssistant.Copy(Output, 0, output, outputIndex * 2, outputLen * 2);
                outputIndex += outputLen;
                resampledOutputSampleCount += outputLen;

                // shift existing buffer
                for (var i = 0; i < (OutputPosition - outputLen); i++)
                {
                    for (var j = 0; j < 2; j++)
                    {
                        Output[i * 2 + j] = Output[(i + outputLen) * 2 + j];
                    }
                }
                OutputPosition -= outputLen;
            }

            // do resample                
            if (OutputPosition == 0)
            {
                if (factor < 1)
                {
                    // When downsampling, gain is scaled by the factor to match the wider filter
                    // stride.
                    lowPassScale = (float)(lowPassScale * factor);
                }

                do
                {
                    // set input length
                    var inputRun = (InputSize - InputRead);

                    // run buffers
                    if (inputRun >= (inputSampleCount - resampledInputSampleCount))
                    {
                        inputRun = (inputSampleCount - resampledInputSampleCount);
                    }

                    BitAssistant.Copy(input, inputIndex * 2, Input, InputRead * 2, inputRun * 2);
                    inputIndex += inputRun;
                    resampledInputSampleCount += inputRun;
                    InputRead += inputRun;

                    // append pad samples for last samples in execution
                    int resampledInputLength;
                    // On the final batch the tail is padded with zeros so the last real samples
                    // can be filtered and flushed.
                    if (lastBatch && resampledInputSampleCount == inputSampleCount)
                    {
                        resampledInputLength = InputRead - InputOffset;

                        for (var i = 0; i < InputOffset; i++)
                        {
                            for (var j = 0; j < 2; j++)
                            {
                                Input[(InputRead + i) * 2 + j] = 0;
                            }
                        }
                    }
                    else
                    {
                        // Otherwise the last InputOffset samples are held back because their
                        // right-hand history has not arrived.
                        resampledInputLength = InputRead - 2 * InputOffset;
                    }

                    // exit if nothing to resample
                    if (resampledInputLength <= 0)
                    {
                        break;
                    }

                    // resample
                    int outputLen;
                    if (factor >= 1)
                    {
                        outputLen = Upsample(Input, Output, factor, resampledInputLength, wingLength, lowPassScale, impulseResponse, impulseResponseDeltas, interpolate);
                    }
                    else
                    {
                        outputLen = Downsample(Input, Output, factor, resampledInputLength, wingLength, lowPassScale, impulseResponse, impulseResponseDeltas, interpolate);
                    }
                    // The filters return a byte count; this makes it a sample count.
                    outputLen /= 2;

                    // get new time and input position
                    Time -= resampledInputLength;
                    InputPosition += resampledInputLength;

                    // integer part time    
                    var timeInt = (int)Time - InputOffset;
                    if (timeInt != 0)
                    {
                        Time -= timeInt;
                        InputPosition += timeInt;
                    }

                    // shift existing buffer
                    var inputLen = (InputRead - (InputPosition - InputOffset));
                    // Keeps the last InputOffset samples before the new position as history for
                    // the next run.
                    for (var i = 0; i < inputLen; i++)
                    {
                        for (var j = 0; j < 2; j++)
                        {
                            Input[i * 2 + j] = Input[(i + (InputPosition - InputOffset)) * 2 + j];
                        }
                    }
                    InputRead = inputLen;
                    InputPosition = InputOffset;
                    OutputPosition = outputLen;

                    // copy outputs
                    if (OutputPosition != 0 && (outputSampleCount - resampledOutputSampleCount) > 0)
                    {
                        inputRun = MathAssistant.Min(outputSampleCount - resampledOutputSampleCount, OutputPosition);
                        BitAssistant.Copy(Output, 0, output, outputIndex * 2, inputRun * 2);
                        outputIndex += inputRun;
                        resampledOutputSampleCount += inputRun;

                        // shift existing buffer
                        for (var i = 0; i < (OutputPosition - inputRun); i++)
                        {
                            for (var j = 0; j < 2; j++)
                            {
                                Output[i * 2 + j] = Output[(i + inputRun) * 2 + j];
                            }
                        }
                        OutputPosition -= inputRun;
                    }

                } while (OutputPosition == 0);
            }

            // log input completion
            return (resampledInputSampleCount == inputSampleCount);
        }

        #endregion

        #region Upsample

        private int Upsample(byte[] input, byte[] output, double factor, int inputPosition, int wingLength, float lowPassScale, float[] impulseResponse, float[] impulseResponseDeltas, bool interpolate)
        {

                    /*  Keep the sample arrays pointing to the current sample       x  x  x  x  x  y  y  y  y  y
                        in the series, and pointing to the last output sample           ^           ^
                    */

            // init
            byte[] sampleArray = input;
            int sampleIndex = 0;
            byte[] sampleArrayOut = output;
            int sampleIndexOut = 0;
            double time = Time;
            // Each output sample advances by 1/factor input samples; at factor 2 that is 0.5.
            double timeIncrement = (double)1 / factor;

            // The loop bound starts from Time, so output stops once the time passes the samples
            // ready to filter.
            for (double endTime = time + inputPosition; time < endTime;)
            {
                double phase, weight1;

                // get coefs
                phase = time - MathAssistant.Floor(time);
                weight1 = 1 - phase;

                // set sample index
                sampleIndex = (int)time * 2;

                // get first point
                float v1 = Upsample(impulseResponse, impulseResponseDeltas, wingLength, interpolate, sampleArray, sampleIndex, phase, -2);

                // move to right answers (not centered due to even/odd length)
                sampleIndex += 2;

                // multiply with right answer
                v1 += Upsample(impulseResponse, impulseResponseDeltas, wingLength, interpolate, sampleArray, sampleIndex, weight1, 2);


                // apply lowpass filter
                v1 *= lowPassScale;

                // stuff in buffer
                WritePcmShort(ShortFromFloat(v1), sampleArrayOut, sampleIndexOut);
                sampleIndexOut += 2;

                // time of next sample to calculate
                time += timeIncrement;
            }

            // return sample time and output length
            Time = time;
            return sampleIndexOut;
        }

        #endregion

        #region Downsample

        private int Downsample(byte[] input, byte[] output, double factor, int inputPosition, int wingLength, float lowpassScale, float[] impulseResponse, float[] impulseResponseDeltas, bool interpolate)
        {
            /*  Keep the sample arrays pointing to the current sample       x  x  x  x  x  y  y  y  y  y
                in the series, and pointing to the last output sample           ^           ^
            */

            // init
            byte[] sampleArray = input;
            int sampleIndex = 0;
            byte[] sampleArrayOut = output;
            int sampleIndexOut = 0;
            double time = Time;
            double timeIncrement = (double)1 / factor;
            // When downsampling the table is walked with a stride of factor * Npc, which widens
            // the filter to cut below the new Nyquist rate.
            double samplingPeriod = MathAssistant.Min(Npc, factor * Npc);

            for (double endTime = time + inputPosition; time < endTime;)
            {
                double phase, weight1;

                // get coefs
                phase = time - MathAssistant.Floor(time);
                weight1 = 1 - phase;

                // set sample index
                sampleIndex = (int)time * 2;

                // get first point
                float v1 = Downsample(impulseResponse, impulseResponseDeltas, wingLength, interpolate, sampleArray, sampleIndex, phase, -2, samplingPeriod);

                // move to right answers (not centered due to even/odd length)
                sampleIndex += 2;

                // multiply with right answer
                v1 += Downsample(impulseResponse, impulseResponseDeltas, wingLength, interpolate, sampleArray, sampleIndex, weight1, 2, samplingPeriod);


                // apply lowpass filter
                v1 *= lowpassScale;

                // write data into buffer
                WritePcmShort(ShortFromFloat(v1), sampleArrayOut, sampleIndexOut);
                sampleIndexOut += 2;

                // time of next sample to calculate
                time += timeIncrement;
            }

            // return sample time and output length
            Time = time;
            return sampleIndexOut;
        }

        #endregion

        #region WritePcmShort

        /// <summary>
        /// Writes a 16-bit PCM sample into the output buffer.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="output"></param>
        /// <param name="index"></param>
        private void WritePcmShort(short input, byte[] output, int index)
        {
            output[index] = (byte)(input & 0x00ff);
            // Little-endian byte order, matching ReadPcmShort.
            output[index + 1] = (byte)((input & 0xff00) >> 8);
        }

        #endregion

        #region ShortFromFloat

        /// <summary>
        /// Converts a normalized floating point value (-1 to 1 range) to a PCM (-32768 to 32767 range).
        /// </summary>
        /// <param name="value">The normalized value.</param>
        /// <returns>The PCM value.</returns>
        private static short ShortFromFloat(float value)
        {
            // Convert floats to shorts.
            value *= 0x8000;

            // Watch for clipping
            if (value > 32767.0f)
            {
                value = 32767.0f;
            }
            if (value < -32768.0f)
            {
                value = -32768.0f;
            }

            // Return value
            return (short)value;
        }

        #endregion

        #region FloatFromShort

        /// <summary>
        /// Converts a PCM (-32768 to 32767 range) to a normalized floating point value (-1 to 1 range).
        /// </summary>
        /// <param name="value">The PCM value.</param>
        /// <returns>The normalized value.</returns>
        private static float FloatFromShort(short value)
        {
            // Convert to normalized float
            float returnValue = value / 32768.0f;

            // Watch for clipping
            if (returnValue > 1.0f)
            {
                returnValue = 1.0f;
            }
            if (returnValue < -1.0f)
            {
                returnValue = -1.0f;
            }

            // Return
            return returnValue;
        }

        #endregion

        #region ReadPcmShort

        /// <summary>
        /// Read 16-bit PCM data in range -32768 to 32767.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="index"></param>
        private static short ReadPcmShort(byte[] input, int index)
        {
            // Low byte first; the cast to short restores the sign of the high byte.
            return (short)((input[index] & 0x00ff) | ((input[index + 1] & 0x00ff) << 8));
        }

        #endregion

        #region Zero

        /// <summary>
        /// Modified Bessel function of the first kind, zeroth order, of x.
        /// </summary>
        /// <param name="x"></param>
        private static double Zero(double x)
        {
            int i = 1;
            double r1, r2;
            double halfX = x / 2;
            double result = 1;

            // series approximation
            r2 = 1;
            do
            {
                // Each term of the series is the previous one times (x / 2i) squared.
                r1 = halfX / i;
                i++;
                r1 *= r1;
                r2 *= r1;
                result += r2;
            }
            while (r2 >= EpsilonZero * result);

            // return result
            return result;
        }

        #endregion

        #region LowpassFilter

        /// <summary>
        /// Calculates the FIR filter to run in the lowpass filter.
        /// </summary>
        /// <param name="coefficients"></param>
        /// <param name="coefficientCount"></param>
        /// <param name="frequency"></param>
        /// <param name="beta"></param>
        /// <param name="order"></param>
        private static void LowpassFilter(double[] coefficients, int coefficientCount, double frequency, double beta, int order)
        {
            // locals
            int i;
            double d, u, step, r;

            // setup initial coef
            coefficients[0] = 2 * frequency;

            // ideal lowpass response
            for (i = 1; i < coefficientCount; i++)
            {
                // Entry i is i/Npc samples from the centre, so the table samples the sinc Npc
                // times per sample.
                d = MathAssistant.Pi * i / order;
                coefficients[i] = MathAssistant.Sin(2 * d * frequency) / d;
            }

            // apply window
            u = 1.0 / Zero(beta);
            // Kaiser window over the table, reaching zero weight at the last entry.
            step = 1.0 / (coefficientCount - 1);
            for (i = 1; i < coefficientCount; i++)
            {
                d = i * step;
                r = 1 - d * d;
                r = (r < 0) ? 0 : r;
                coefficients[i] *= Zero(beta * MathAssistant.Sqrt(r)) * u;
            }
        }

        #endregion

        #region UpsampleOrig

        /// <summary>
        /// Factor >= 1 resampling.
        /// </summary>
        /// <param name="impulseResponse"></param>
        /// <param name="impulseResponseDeltas"></param>
        /// <param name="wingLength"></param>
        /// <param name="interpolate"></param>
        /// <param name="sampleArray"></param>
        /// <param name="sampleIndex"></param>
        /// <param name="phase"></param>
        /// <param name="increment"></param>
        private static float Upsample(float[] impulseResponse, float[] impulseResponseDeltas, int wingLength, bool interpolate, byte[] sampleArray, int sampleIndex, double phase, int increment)
        {
            // init
            var eta = 0.0;
            // Converts the fraction of a sample into a table position.
            phase *= Npc;
            var v = 0f;
            var impulseResponseLocal = impulseResponse;
            var impulseResponseIndex = (int)phase;
            var impulseResponseLength = wingLength;
            var impulseResponseDeltasLocal = impulseResponseDeltas;
            var impulseResponseDeltasIndex = (int)phase;

            // increment starting impulse index if reverse order and reading sample 0
            if (increment == 2)
            {
                // The right wing starts one sample later, so one fewer table entry is used.
                impulseResponseLength--;
                // At phase zero the centre tap was already applied by the left wing, so the right
                // wing skips it.
                if (phase == 0)
                {
                    impulseResponseIndex += Npc;
                    impulseResponseDeltasIndex += Npc;
                }
            }

            // set linear interpolation fraction
            if (interpolate)
            {
                eta = phase - MathAssistant.Floor(phase);
            }

            // compute result sample
            if (interpolate)
            {
                while (impulseResponseIndex < impulseResponseLength)
                {
                    float val = impulseResponseLocal[impulseResponseIndex];
                    val += (float)(impulseResponseDeltasLocal[impulseResponseDeltasIndex] * eta);
                    impulseResponseDeltasIndex += Npc;
                    val *= FloatFromShort(ReadPcmShort(sampleArray, sampleIndex));
                    v += val;
                    impulseResponseIndex += Npc;
                    sampleIndex += increment;
                }
            }
            else
            {
                while (impulseResponseIndex < impulseResponseLength)
                {
                    float val = impulseResponseLocal[impulseResponseIndex];
                    val *= FloatFromShort(ReadPcmShort(sampleArray, sampleIndex));
                    v += val;
                    impulseResponseIndex += Npc;
                    sampleIndex += increment;
                }
            }

            // return next sample
            return v;
        }

        #endregion

        #region DownsampleOrig

        /// <summary>
        /// Factor less than 1 resampling.
        /// </summary>
        /// <param name="impulseResponse"></param>
        /// <param name="impulseResponseDeltas"></param>
        /// <param name="wingLength"></param>
        /// <param name="interpolate"></param>
        /// <param name="sampleArray"></param>
        /// <param name="sampleIndex"></param>
        /// <param name="phase"></param>
        /// <param name="increment"></param>
        /// <param name="samplingPeriod"></param>
        private static float Downsample(float[] impulseResponse, float[] impulseResponseDeltas, int wingLength, bool interpolate, byte[] sampleArray, int sampleIndex, double phase, int increment, double samplingPeriod)
        {
            // init
            var v = (float)0.0;
            // Position is a fractional table index because samplingPeriod need not be a whole
            // number when downsampling.
            var position = phase * samplingPeriod;
            var length = wingLength;
            var impulseResponseLocal = impulseResponse;
            var impulseResponseIndex = 0;

            // increment starting impulse index if reverse order and reading sample 0
            if (increment == 2)
            {
                length--;
                if (phase == 0)
                {
                    position += samplingPeriod;
                }
            }

            // compute result sample
            if (interpolate)
            {
                var impulseResponseDeltasLocal = impulseResponseDeltas;
                var impulseResponseDeltasIndex = 0;

                impulseResponseIndex = (int)position;

                while (impulseResponseIndex < length)
                {
                    float val = impulseResponseLocal[impulseResponseIndex];
                    impulseResponseDeltasIndex = (int)position;
                    var eta = (float)(position - MathAssistant.Floor(position));
                    val += (impulseResponseDeltasLocal[impulseResponseDeltasIndex] * eta);
                    val *= FloatFromShort(ReadPcmShort(sampleArray, sampleIndex));
                    v += val;
                    position += samplingPeriod;
                    sampleIndex += increment;
                    impulseResponseIndex = (int)position;
                }
            }
            else
            {
                impulseResponseIndex = (int)position;

                while (impulseResponseIndex < length)
                {
                    float val = impulseResponseLocal[impulseResponseIndex];
                    val *= FloatFromShort(ReadPcmShort(sampleArray, sampleIndex));
                    v += val;
                    position += samplingPeriod;
                    sampleIndex += increment;
                    impulseResponseIndex = (int)position;
                }
            }

            // return next sample
            return v;
        }

        #endregion

        #endregion
    }
}
