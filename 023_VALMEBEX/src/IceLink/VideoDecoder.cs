using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Decodes compressed video.
    /// </summary>
    [ComVisible(true)]
    public abstract class VideoDecoder : VideoPipe
    {
        private bool _DelayDecodeOnPendingKeyFrame = true;
        private long _FrameRateBaseSystemTimestamp = -1;
        private AtomicLong _FramesDecoded = new AtomicLong();
        
        /// <summary>
        /// The frame width.
        /// </summary>
        public int FrameWidth { get; private set; }
        
        /// <summary>
        /// The frame height.
        /// </summary>
        public int FrameHeight { get; private set; }
        
        /// <summary>
        /// The frame rate.
        /// </summary>
        public int FrameRate
        {
            get
            {
                // -1 means no frame has been raised yet, so the rate is reported as 0.
                if(_FrameRateBaseSystemTimestamp == -1) { return 0; }
                long diff = ManagedStopwatch.GetTimestamp() - _FrameRateBaseSystemTimestamp;
                if (diff < Constants.TicksPerSecond) { return 0; }
                // Average since the first raised frame, not a sliding window. For example, 300
                // frames over 10 seconds of ticks gives 30; any span under one second reports 0.
                return (int)((FramesDecoded * Constants.TicksPerSecond) / diff);
            }
        }

        /// <summary>
        /// The frames decoded.
        /// </summary>
        public long FramesDecoded
        {
            get { return _FramesDecoded.Value; }
        }

        /// <summary>
        /// Constructs an instance of video decoder.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        /// <param name="outputFormat">The output format.</param>
        public VideoDecoder(VideoFormat inputFormat, VideoFormat outputFormat) :
            base(inputFormat, outputFormat)
        {
        }

        /// <summary>
        /// Sends a key frame request.
        /// </summary>
        /// <param name="reason">The reason.</param>
        protected void SendKeyFrameRequest(string reason)
        {
            IVideoOutput input = Input;
            // With no input, or after a key frame has been seen once, a PLI is sent. A FIR is sent
            // only before the first key frame, and it carries the input's CCM sequence number.
            if (KeyFrameEverReceived || input == null)
            {
                if(Log.IsVerboseEnabled) { Log.Verbose(String.Format("Video decoder raising picture loss indication (PLI). {0}", reason)); }

                RaiseControlFrame(new PliControlFrame());
            }
            else
            {
                if (Log.IsVerboseEnabled) { Log.Verbose(String.Format("Video decoder raising full intra request (FIR). {0}", reason)); }

                RaiseControlFrame(new FirControlFrame(input.GetCcmSequenceNumber()));
            }
            // Clearing this makes DelayDecode true again, so frames are held back until the next
            // key frame arrives.
            KeyFrameReceived = false;
        }
        
        /// <summary>
        /// Indicates whether the specified buffer is a key frame.
        /// </summary>
        /// <param name="dataBuffer">The data buffer.</param>
        /// <returns>Whether the specified buffer is a key frame.</returns>
        protected abstract bool IsKeyFrame(DataBuffer dataBuffer);
        
        private volatile bool KeyFrameReceived;
        private volatile bool KeyFrameEverReceived;
        private bool _FirstFrameDecoded;
        
        /// <summary>
        /// Processes a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // While delay is active, each non-key frame triggers a fresh request and is not
            // decoded. This loop only ends when a key frame shows up.
            if (DelayDecode)
            {
                if (!IsKeyFrame(inputBuffer.DataBuffer))
                {
                    SendKeyFrameRequest("Decoder needs keyframe.");
                    return;
                }

                KeyFrameReceived = true;

                // The first key frame only marks the stream as started. Later key frames answer a
                // FIR, so the CCM sequence number is advanced to keep the next FIR distinct.
                if (!KeyFrameEverReceived)
                {
                    KeyFrameEverReceived = true;
                }
                else
                {
                    IVideoOutput input = Input;
                    if (input != null)
                    {
                        input.IncrementCcmSequenceNumber();
                    }
                }
            }
        }

        /// <summary>
        /// Gets the minimum input bitrate.
        /// </summary>
        public override int MinInputBitrate
        {
            // -1 means no bitrate constraint on either side.
            get { return -1; }
        }

        /// <summary>
        /// Gets the maximum input bitrate.
        /// </summary>
        public override int MaxInputBitrate
        {
            get { return -1; }
        }

        /// <summary>
        /// Gets the minimum output bitrate.
        /// </summary>
        public override int MinOutputBitrate
        {
            get { return -1; }
        }

        /// <summary>
        /// Gets the maximum output bitrate.
        /// </summary>
        public override int MaxOutputBitrate
        {
            get { return -1; }
        }

        /// <summary>
        /// Whether to automatically delay decode until a key frame has been received.
        /// </summary>
        public bool DelayDecodeOnPendingKeyFrame
        {
            get { return _DelayDecodeOnPendingKeyFrame; }
            set { _DelayDecodeOnPendingKeyFrame = value; }
        }

        /// <summary>
        /// Whether to delay decode.
        /// </summary>
        protected bool DelayDecode
        {
            // This is false once a key frame has been received, and stays false until
            // SendKeyFrameRequest clears that flag again.
            get { return DelayDecodeOnPendingKeyFrame && !KeyFrameReceived; }
        }

        /// <summary>
        /// Raises a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        protected override void RaiseFrame(VideoFrame frame)
        {
            _FramesDecoded.Increment();
            // The rate window begins at the first raised frame, not at construction. This field is
            // written without synchronization.
            if (_FrameRateBaseSystemTimestamp == -1)
            {
                _FrameRateBaseSystemTimestamp = ManagedStopwatch.GetTimestamp();
            }
            FrameWidth = frame.LastBuffer.Width;
            FrameHeight = frame.LastBuffer.Height;
            
            // The FrameDecoded stat is raised only once per instance, on the first output frame.
            if (!_FirstFrameDecoded)
            {
                _FirstFrameDecoded = true;
                RaiseControlFrame(new StatControlFrame() { Type = StatControlFrameType.FrameDecoded, Timestamp = ManagedStopwatch.GetTimestamp() });
            }

            base.RaiseFrame(frame);
        }

        /// <summary>
        /// Processes track stats from the input.
        /// </summary>
        /// <param name="trackStats">The track stats.</param>
        protected override void DoProcessTrackStatsFromInput(MediaTrackStats trackStats)
        {
            base.DoProcessTrackStatsFromInput(trackStats);

            // Size and rate come from the last raised frame. They stay 0 until a frame has been
            // decoded.
            trackStats.FrameWidth = FrameWidth;
            trackStats.FrameHeight = FrameHeight;
            trackStats.FrameRate = FrameRate;
            trackStats.FramesDecoded = FramesDecoded;
        }
    }
}
