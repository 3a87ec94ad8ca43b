using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {

    /// <summary>
    /// Used to test video streaming without a capture device. Useful for automated tests.
    /// </summary>
    [ComVisible(true)]
    public class FakeVideoSource : CameraSourceBase {

        #region Fields

        private ManagedTimer _Timer;
        private double _Hue;
        private double _Saturation;
        private double _Brightness;

        #endregion

        #region Properties

        /// <summary>
        /// The friendly name of the source.
        /// </summary>
        public override string Label {
            get {
                return "Fake Video Source";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new source using the Bgr format.
        /// </summary>
        /// <param name="config">The configuration to use.</param>
        public FakeVideoSource(VideoConfig config) : this(config, VideoFormat.Bgr) { }

        /// <summary>
        /// Creates a new source.
        /// </summary>
        /// <param name="config">The configuration to use.</param>
        /// <param name="format">The format to use.</param>
        public FakeVideoSource(VideoConfig config, VideoFormat format)
            : base(format, config) {
        }

        #endregion

        #region Methods

        /// <summary>
        /// Starts processing.
        /// </summary>
        protected override Future<object> DoStart() {
            var promise = new Promise<object>();
            try {

                // Each start restarts the colour cycle at hue 0 with full saturation and
                // brightness.
                _Hue = 0.0;
                _Saturation = 1.0;
                _Brightness = 1.0;

                // Config must be set before the timer, whose interval is derived from its frame
                // rate.
                Config = TargetConfig;

                // The interval truncates to whole milliseconds: 30 fps gives 33 ms, about 30.3
                // frames per second.
                _Timer = new ManagedTimer((int)(1000.0 / Config.FrameRate), RaiseData);
                _Timer.Start();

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
            return _Timer.StopAsync();
        }

        private void RaiseData() {

            // Config and format are read once so the buffer size and the frame agree.
            var config = Config;
            var format = OutputFormat;
            var frameLength = VideoBuffer.GetMinimumBufferLength(config.Width, config.Height, format.Name);
            var dataBuffer = DataBufferPool.Instance.Take(frameLength);

            try {
                // The colour is taken before the hue advances, so the first frame uses hue 0.
                var color = Color.FromHsb(_Hue, _Saturation, _Brightness);

                // 0.005 per frame makes a full cycle in 200 frames, about 6.7 s at 30 fps.
                _Hue += 0.005;
                if (_Hue >= 1.0) {
                    _Hue = 0.0;
                }

                var origVideoBuffer = VideoBuffer.CreateCustom(config.Width, config.Height, color.R, color.G, color.B, format.Name, dataBuffer);
                RaiseFrame(new VideoFrame(origVideoBuffer));
            }
            catch (Exception ex) {
                Log.Error("Could not raise frame.", ex);
            }
            finally {
                // Returned to the pool even when raising fails.
                dataBuffer.Free();
            }
        }

        #endregion
    }
}
