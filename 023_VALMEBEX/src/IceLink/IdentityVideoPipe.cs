using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An IdentityVideoPipe emits the exact same VideoFrames as consumed.
    /// </summary>
    [ComVisible(true)]
    public class IdentityVideoPipe : VideoPipe
    {
        /// <summary>
        /// A human-readable label.
        /// </summary>
        public override string Label
        {
            get
            {
                // Named after the output format, which matches the input at construction.
                return string.Format("Identity Video Pipe ({0})", OutputFormat.FullName);
            }
        }

        /// <summary>
        /// Create a new VideoPipe.
        /// </summary>
        public IdentityVideoPipe(VideoFormat format)
            : base(format.Clone(), format.Clone())
        {
        }

        /// <summary>
        /// Updates the minimum input bitrate.
        /// </summary>
        public void UpdateMinInputBitrate(int minInputBitrate)
        {
            // Bitrate, scale, frame-rate, size and encoding setters below only record the values;
            // the pipe does nothing to enforce them.
            MinInputBitrate = minInputBitrate;
        }

        /// <summary>
        /// Updates the maximum input bitrate.
        /// </summary>
        public void UpdateMaxInputBitrate(int maxInputBitrate)
        {
            MaxInputBitrate = maxInputBitrate;
        }

        /// <summary>
        /// Updates the minimum output bitrate.
        /// </summary>
        public void UpdateMinOutputBitrate(int minOutputBitrate)
        {
            MinOutputBitrate = minOutputBitrate;
        }

        /// <summary>
        /// Updates the maximum output bitrate.
        /// </summary>
        public void UpdateMaxOutputBitrate(int maxOutputBitrate)
        {
            MaxOutputBitrate = maxOutputBitrate;
        }

        /// <summary>
        /// Updates the target output bitrate.
        /// </summary>
        public void UpdateTargetOutputBitrate(int targetOutputBitrate)
        {
            TargetOutputBitrate = targetOutputBitrate;
        }

        /// <summary>
        /// Updates the minimum input scale.
        /// </summary>
        public void UpdateMinInputScale(double minInputScale)
        {
            MinInputScale = minInputScale;
        }

        /// <summary>
        /// Updates the maximum input scale.
        /// </summary>
        public void UpdateMaxInputScale(double maxInputScale)
        {
            MaxInputScale = maxInputScale;
        }

        /// <summary>
        /// Updates the minimum output scale.
        /// </summary>
        public void UpdateMinOutputScale(double minOutputScale)
        {
            MinOutputScale = minOutputScale;
        }

        /// <summary>
        /// Updates the maximum output scale.
        /// </summary>
        public void UpdateMaxOutputScale(double maxOutputScale)
        {
            MaxOutputScale = maxOutputScale;
        }

        /// <summary>
        /// Updates the target output scale.
        /// </summary>
        public void UpdateTargetOutputScale(double targetOutputScale)
        {
            TargetOutputScale = targetOutputScale;
        }

        /// <summary>
        /// Updates the minimum input frame rate.
        /// </summary>
        public void UpdateMinInputFrameRate(double minInputFrameRate)
        {
            MinInputFrameRate = minInputFrameRate;
        }

        /// <summary>
        /// Updates the maximum input frame rate.
        /// </summary>
        public void UpdateMaxInputFrameRate(double maxInputFrameRate)
        {
            MaxInputFrameRate = maxInputFrameRate;
        }

        /// <summary>
        /// Updates the minimum output frame rate.
        /// </summary>
        public void UpdateMinOutputFrameRate(double minOutputFrameRate)
        {
            MinOutputFrameRate = minOutputFrameRate;
        }

        /// <summary>
        /// Updates the maximum output frame rate.
        /// </summary>
        public void UpdateMaxOutputFrameRate(double maxOutputFrameRate)
        {
            MaxOutputFrameRate = maxOutputFrameRate;
        }

        /// <summary>
        /// Updates the target output frame rate.
        /// </summary>
        public void UpdateTargetOutputFrameRate(double targetOutputFrameRate)
        {
            TargetOutputFrameRate = targetOutputFrameRate;
        }

        /// <summary>
        /// Updates the minimum input size.
        /// </summary>
        public void UpdateMinInputSize(Size minInputSize)
        {
            MinInputSize = minInputSize;
        }

        /// <summary>
        /// Updates the maximum input size.
        /// </summary>
        public void UpdateMaxInputSize(Size maxInputSize)
        {
            MaxInputSize = maxInputSize;
        }

        /// <summary>
        /// Updates the minimum output size.
        /// </summary>
        public void UpdateMinOutputSize(Size minOutputSize)
        {
            MinOutputSize = minOutputSize;
        }

        /// <summary>
        /// Updates the maximum output size.
        /// </summary>
        public void UpdateMaxOutputSize(Size maxOutputSize)
        {
            MaxOutputSize = maxOutputSize;
        }

        /// <summary>
        /// Updates the target output size.
        /// </summary>
        public void UpdateTargetOutputSize(Size targetOutputSize)
        {
            TargetOutputSize = targetOutputSize;
        }

        /// <summary>
        /// Updates the minimum input encoding.
        /// </summary>
        public void UpdateMinInputEncoding(EncodingInfo minInputEncoding)
        {
            MinInputEncoding = minInputEncoding;
        }

        /// <summary>
        /// Updates the maximum input encoding.
        /// </summary>
        public void UpdateMaxInputEncoding(EncodingInfo maxInputEncoding)
        {
            MaxInputEncoding = maxInputEncoding;
        }

        /// <summary>
        /// Updates the minimum output encoding.
        /// </summary>
        public void UpdateMinOutputEncoding(EncodingInfo minOutputEncoding)
        {
            MinOutputEncoding = minOutputEncoding;
        }

        /// <summary>
        /// Updates the maximum output encoding.
        /// </summary>
        public void UpdateMaxOutputEncoding(EncodingInfo maxOutputEncoding)
        {
            MaxOutputEncoding = maxOutputEncoding;
        }

        /// <summary>
        /// Updates the target output encoding.
        /// </summary>
        public void UpdateTargetOutputEncoding(EncodingInfo targetOutputEncoding)
        {
            TargetOutputEncoding = targetOutputEncoding;
        }

        /// <summary>
        /// The frame passes through as is; no scaling, rate change or re-encoding happens here.
        /// </summary>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            RaiseFrame(frame);
        }

        protected override void DoDestroy()
        {
        }
    }
}
