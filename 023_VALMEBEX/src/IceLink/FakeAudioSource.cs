using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
    /// <summary>
    /// Used to test audio streaming without a capture device. Useful for automated tests.
    /// </summary>
    [ComVisible(true)]
    public class FakeAudioSource : AudioSource {

        #region Fields

        private AudioClock _Clock;
        private long _SignalCounter;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the frequency used in the sinusoidal wave.
        /// </summary>
        public new float Frequency { get; private set; }

        /// <summary>
        /// Gets the amplitude used in the sinusoidal wave.
        /// </summary>
        public int Amplitude { get; private set; }

        /// <summary>
        /// Gets the latency after encoding that data will be accessed.
        /// </summary>
        /// <returns>The latency in milliseconds.</returns>
        public int Latency { get; private set; }

        /// <summary>
        /// The friendly name of the source.
        /// </summary>
        public override string Label {
            get {
                return "Fake Audio Source";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new source using a frequency of 440.
        /// </summary>
        /// <param name="config">The configuration to use.</param>
        public FakeAudioSource(AudioConfig config)
            : this(config, 440) {
        }

        /// <summary>
        /// Creates a new source using an amplitude of 16384.
        /// </summary>
        /// <param name="config">The configuration to use.</param>
        /// <param name="frequency">The frequency to use.</param>
        public FakeAudioSource(AudioConfig config, float frequency)
            : this(config, frequency, 16384) {
        }

        /// <summary>
        /// Creates a new source.
        /// </summary>
        /// <param name="config">The configuration to use.</param>
        /// <param name="frequency">The frequency to use.</param>
        /// <param name="amplitude">The amplitude to use.</param>
        public FakeAudioSource(AudioConfig config, float frequency, int amplitude)
            : this(config, frequency, amplitude, 100) {
        }

        /// <summary>
        /// Creates a new source.
        /// </summary>
        /// <param name="config">The configuration to use.</param>
        /// <param name="frequency">The frequency to use.</param>
        /// <param name="amplitude">The amplitude to use.</param>
        /// <param name="latency">The latency to use.</param>
        public FakeAudioSource(AudioConfig config, float frequency, int amplitude, int latency)
            : base(new VALMEBEX.IceLink.Pcm.Format(config)) {
            Frequency = frequency;
            Amplitude = amplitude;
            Latency = latency;
            OutputSynchronizable = true;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Starts processing.
        /// </summary>
        protected override Future<object> DoStart() {
            var promise = new Promise<object>();
            try {
                // Restarting begins the tone again at phase zero.
                _SignalCounter = 0;
                // The clock calls RaiseData once per frame with the frame's byte size and its
                // duration in milliseconds.
                _Clock = new AudioClock(Config.ClockRate, Config.ChannelCount, RaiseData);
                _Clock.Start();
                promise.Resolve(null);
            }
            catch (Exception ex) {
                promise.Reject(ex);
            }
            return promise;
        }

        /// <summary>
        /// Stops processing.
        /// </summary>
        protected override Future<object> DoStop() {
            var promise = new Promise<object>();
            try {
                // If DoStart has not run, _Clock is null and the resulting exception rejects the
                // promise.
                _Clock.Stop();
                promise.Resolve(null);
            }
            catch (Exception ex) {
                promise.Reject(ex);
            }
            return promise;
        }

        private void RaiseData(int frameSize, int frameDuration) {

            // The pooled buffer is returned in the finally block, also when filling or raising
            // throws.
            var dataBuffer = DataBufferPool.Instance.Take(frameSize, true);
            try {
                FillDataBuffer(frameDuration, dataBuffer);
                RaiseFrame(new AudioFrame(frameDuration, new AudioBuffer(dataBuffer, OutputFormat)));
            }
            catch (Exception ex) {
                // Errors are logged and not rethrown, so one bad frame does not propagate into the
                // clock's callback.
                Log.Error("Could not raise frame.", ex);
            }
            finally {
                dataBuffer.Free();
            }
        }

        private void FillDataBuffer(int frameDuration, DataBuffer dataBuffer) {
            short value;
            int bytesRead = 0;
            // This counts samples per channel, not bytes. 48000 Hz for 20 ms gives 960, so stereo
            // writes 960 × 2 channels × 2 bytes = 3840 bytes.
            int bytesExpected = OutputFormat.ClockRate * frameDuration / 1000;
            // Phase step per sample; 440 Hz at 48000 Hz is about 0.0576 radians.
            double angleBase = 2.0 * MathAssistant.Pi * Frequency / OutputFormat.ClockRate;
            for (int i = 0; i < bytesExpected; ++i) {
                // Amplitude must fit in a short so the cast keeps the peak; the default 16384
                // peaks at half of full scale.
                value = (short)(Amplitude * MathAssistant.Sin(angleBase * _SignalCounter++));
                // Resets the counter before it can overflow.
                if (_SignalCounter >= long.MaxValue) {
                    _SignalCounter = 0;
                }

                // The same 16-bit sample goes to every channel, interleaved.
                for (var j = 0; j < OutputFormat.ChannelCount; ++j) {
                    dataBuffer.Write16(value, bytesRead);
                    bytesRead += 2;
                }
            }
        }

        #endregion
    }
}
