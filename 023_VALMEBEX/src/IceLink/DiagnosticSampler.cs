using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides metrics on data samples.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DiagnosticSampler
    {
        private AtomicInteger _arrayPointer;
        /// <summary>
        /// Ring of the most recent samples for the moving average; AddSample picks the slot from
        /// _arrayPointer modulo its length.
        /// </summary>
        private Int64[] _samples;
        private AtomicLong _min;
        private AtomicLong _max;
        private AtomicLong _count;
        private AtomicLong _sum;

        /// <summary>
        /// Gets the label.
        /// </summary>
        public String Label
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the sample count.
        /// </summary>
        public Int64 Count
        {
            get
            {
                return _count.Value;
            }
        }

        /// <summary>
        /// Gets the number of samples included in the moving average.
        /// </summary>
        public Int32 SamplesInAverage
        {
            get
            {
                return _samples.Length;
            }
        }

        /// <summary>
        /// Gets the minimum.
        /// </summary>
        public Int64 Min
        {
            get
            {
                return _min.Value;
            }
        }

        /// <summary>
        /// Gets the maximum.
        /// </summary>
        public Int64 Max
        {
            get
            {
                return _max.Value;
            }
        }

        /// <summary>
        /// Gets the last value.
        /// </summary>
        public Int64 LastValue
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the sum.
        /// </summary>
        public Int64 Sum
        {
            get
            {
                return _sum.Value;
            }
        }

        /// <summary>
        /// Gets the average.
        /// </summary>
        public Double Average
        {
            get
            {
                // Before the ring fills, only Count entries are averaged, and after that the whole
                // ring is. With no samples this is 0/0, which yields NaN.
                var samples = MathAssistant.Min((Int64)_samples.Length, Count);
                var sampleTotal = 0d;
                for (int b = 0; b < samples; b++)
                {
                    sampleTotal += _samples[b];
                }
                return (sampleTotal / samples);
            }
        }

        /// <summary>
        /// Creates a new DiagnosticSampler.
        /// </summary>
        public DiagnosticSampler() : this((String)null) { }

        /// <summary>
        /// Creates a new DiagnosticSampler.
        /// </summary>
        /// <param name="averageSampleCount">The number of samples to include in the moving average.</param>
        public DiagnosticSampler(Int32 averageSampleCount) : this(averageSampleCount, null) { }

        /// <summary>
        /// Creates a new DiagnosticSampler.
        /// </summary>
        /// <param name="label">A label for the sampler.</param>
        public DiagnosticSampler(String label) : this(100, label) { }

        /// <summary>
        /// Creates a new DiagnosticSampler.
        /// </summary>
        /// <param name="averageSampleCount">The number of samples to include in the moving average.</param>
        /// <param name="label">A label for the sampler.</param>
        public DiagnosticSampler(Int32 averageSampleCount, String label)
        {
            LastValue = 0L;
            Label = label;
            // Starting at Int64.MaxValue makes the first sample always become the minimum.
            _min = new AtomicLong(Int64.MaxValue);
            _max = new AtomicLong();
            _count = new AtomicLong();
            _sum = new AtomicLong();
            _arrayPointer = new AtomicInteger();
            // averageSampleCount must be positive. Zero makes the modulo in AddSample throw
            // DivideByZeroException, and a negative value makes this allocation throw. The
            // parameterless and label-only constructors use 100.
            _samples = new Int64[averageSampleCount];
        }

        /// <summary>
        /// Adds a sample.
        /// </summary>
        /// <param name="longSample">The sample of a long.</param>
        public void AddSample(Int64 longSample)
        {
            // Each field is updated atomically but on its own, so a concurrent reader may see
            // Count, Sum, LastValue and the ring from slightly different moments.
            LastValue = longSample;

            _count.Increment();

            _sum.Add(longSample);

            var arrayPointerValue = _arrayPointer.Increment() - 1;
            var arrayIndex = arrayPointerValue % _samples.Length;
            _samples[arrayIndex] = longSample;

            // The cheap check skips the swap loop when the sample cannot lower the minimum. The
            // loop retries when another thread changed _min between the read and the swap, and
            // recomputing keeps a smaller concurrent value from being overwritten.
            if (_min.Value > longSample)
            {
                var minValue = _min.Value;
                var newMinValue = MathAssistant.Min(minValue, longSample);
                while (_min.CompareAndSwap(minValue, newMinValue) != minValue)
                {
                    minValue = _min.Value;
                    newMinValue = MathAssistant.Min(minValue, longSample);
                }
            }

            // This mirrors the minimum update. It only enters the swap loop when the sample may
            // raise the maximum.
            if (_max.Value < longSample)
            {
                var maxValue = _max.Value;
                var newMaxValue = MathAssistant.Max(maxValue, longSample);
                while (_max.CompareAndSwap(maxValue, newMaxValue) != maxValue)
                {
                    maxValue = _max.Value;
                    newMaxValue = MathAssistant.Max(maxValue, longSample);
                }
            }
        }
    }
}
