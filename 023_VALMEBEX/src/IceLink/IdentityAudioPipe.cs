using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An IdentityAudioPipe emits the exact same AudioFrames as consumed.
    /// </summary>
    [ComVisible(true)]
    public class IdentityAudioPipe : AudioPipe
    {
        /// <summary>
        /// A human-readable label.
        /// </summary>
        public override string Label
        {
            get
            {
                // The label reflects the output format, which starts as a clone equal to the input
                // format.
                return string.Format("Identity Audio Pipe ({0})", OutputFormat.FullName);
            }
        }

        /// <summary>
        /// Create a new AudioPipe.
        /// </summary>
        public IdentityAudioPipe(AudioFormat format)
            : base(format.Clone(), format.Clone())
        {
        }

        /// <summary>
        /// Updates the minimum input bitrate.
        /// </summary>
        public void UpdateMinInputBitrate(int minInputBitrate)
        {
            // These Update methods only store the value; a pass-through pipe applies no bitrate or
            // encoding limits of its own.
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
        /// The frame is forwarded unchanged; the input buffer is not used or copied.
        /// </summary>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            RaiseFrame(frame);
        }

        /// <summary>
        /// Holds no resources of its own, so there is nothing to release.
        /// </summary>
        protected override void DoDestroy()
        {
        }
    }
}
