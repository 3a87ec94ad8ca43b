/*
 * Serves as the base class for video encoders. It records frame size on input, counts encoded
 * frames as they are raised and derives a frame rate from that count. It computes bitrate bounds
 * by combining the codec's limits with the bitrate limits of the downstream outputs. It answers
 * PLI, FIR and LRR feedback for its own SSRC by setting ForceKeyFrame, which the subclass acts on.
 * The size, rate and count are copied into output-side track stats.
 */
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Encodes uncompressed video.
    /// </summary>
    [ComVisible(true)]
    public abstract class VideoEncoder : VideoPipe
    {
        /// <summary>
        /// Each of these holds -1 until it is set. For the timestamp, -1 means no frame has been
        /// raised yet.
        /// </summary>
        private int _TargetBitrate = -1;
        private int _Bitrate = -1;
        private long _FrameRateBaseSystemTimestamp = -1;
        private AtomicLong _FramesEncoded = new AtomicLong();

        /// <summary>
        /// The force key frame flag.
        /// </summary>
        public abstract bool ForceKeyFrame { get; set; }

        /// <summary>
        /// Gets the minimum codec bitrate.
        /// </summary>
        public virtual int MinCodecBitrate
        {
            // Subclasses override this and MaxCodecBitrate to report codec limits. These values
            // bound TargetBitrate and Bitrate.
            get { return -1; }
        }

        /// <summary>
        /// Gets the maximum codec bitrate.
        /// </summary>
        public virtual int MaxCodecBitrate
        {
            get { return -1; }
        }

        /// <summary>
        /// Whether to use a static output bitrate.
        /// </summary>
        public bool StaticOutputBitrate { get; set; }

        /// <summary>
        /// Gets the minimum input bitrate.
        /// </summary>
        public override int MinInputBitrate
        {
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
            get
            {
                int codecMinBitrate = MinCodecBitrate;

                // With StaticOutputBitrate off, the codec minimum is combined through
                // ConstraintUtility.Max with the MinInputBitrate of every output. With it on, only
                // the codec minimum is reported.
                if (!StaticOutputBitrate)
                {
                    foreach (IVideoInput output in Outputs)
                    {
                        codecMinBitrate = ConstraintUtility.Max(codecMinBitrate, output.MinInputBitrate);
                    }
                }

                return codecMinBitrate;
            }
        }

        /// <summary>
        /// Gets the maximum output bitrate.
        /// </summary>
        public override int MaxOutputBitrate
        {
            get
            {
                // This starts from the clamped target rather than MaxCodecBitrate and then
                // combines it through ConstraintUtility.Min with the MaxInputBitrate of each
                // output, unless StaticOutputBitrate is set.
                int codecMaxBitrate = TargetOutputBitrate;

                if (!StaticOutputBitrate)
                {
                    foreach (IVideoInput output in Outputs)
                    {
                        codecMaxBitrate = ConstraintUtility.Min(codecMaxBitrate, output.MaxInputBitrate);
                    }
                }

                return codecMaxBitrate;
            }
        }

        /// <summary>
        /// Gets the target output bitrate.
        /// </summary>
        public override int TargetOutputBitrate
        {
            get { return TargetBitrate; }
            // Setting the target output bitrate writes through to TargetBitrate, so the two always
            // agree.
            protected set { TargetBitrate = value; }
        }

        /// <summary>
        /// Gets the target bitrate.
        /// </summary>
        public virtual int TargetBitrate
        {
            // The raw value is stored and clamped only on read, so a later change in the codec
            // limits changes the result without a new set.
            get { return ConstraintUtility.Clamp(_TargetBitrate, MinCodecBitrate, MaxCodecBitrate); }
            set { _TargetBitrate = value; }
        }

        /// <summary>
        /// Gets the bitrate.
        /// </summary>
        public virtual int Bitrate
        {
            // The same store-raw, clamp-on-read rule as TargetBitrate applies here.
            get { return ConstraintUtility.Clamp(_Bitrate, MinCodecBitrate, MaxCodecBitrate); }
            protected set { _Bitrate = value; }
        }
        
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
                // Returns 0 before the first frame is raised and during the first second after it.
                if (_FrameRateBaseSystemTimestamp == -1) { return 0; }
                long diff = ManagedStopwatch.GetTimestamp() - _FrameRateBaseSystemTimestamp;
                if (diff < Constants.TicksPerSecond) { return 0; }
                // Multiplying before dividing keeps integer precision. Example: 300 frames counted
                // over 10 seconds of ticks gives 300 × TicksPerSecond / (10 × TicksPerSecond) =
                // 30.
                return (int)((FramesEncoded * Constants.TicksPerSecond) / diff);
            }
        }
        
        /// <summary>
        /// The frames encoded.
        /// </summary>
        public long FramesEncoded
        {
            get { return _FramesEncoded.Value; }
        }

        /// <summary>
        /// Constructs an instance of video encoder.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        /// <param name="outputFormat">The output format.</param>
        public VideoEncoder(VideoFormat inputFormat, VideoFormat outputFormat) :
            base(inputFormat, outputFormat)
        {
        }

        /// <summary>
        /// Processes a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <returns>Whether to continue processing.</returns>
        public override bool ProcessFrame(VideoFrame frame)
        {
            // The size is recorded from the incoming uncompressed frame before the base class
            // processes it.
            FrameWidth = frame.LastBuffer.Width;
            FrameHeight = frame.LastBuffer.Height;
            return base.ProcessFrame(frame);
        }
        
        /// <summary>
        /// Raises a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        protected override void RaiseFrame(VideoFrame frame)
        {
            // The count rises on output, and the first raised frame fixes the base timestamp used
            // by FrameRate.
            _FramesEncoded.Increment();
            if (_FrameRateBaseSystemTimestamp == -1)
            {
                _FrameRateBaseSystemTimestamp = ManagedStopwatch.GetTimestamp();
            }

            base.RaiseFrame(frame);
        }

        /// <summary>
        /// Processes track stats from the output.
        /// </summary>
        /// <param name="trackStats">The track stats.</param>
        protected override void DoProcessTrackStatsFromOutput(MediaTrackStats trackStats)
        {
            // These stats are set on the output side, after the base values are filled in.
            base.DoProcessTrackStatsFromOutput(trackStats);

            trackStats.FrameWidth = FrameWidth;
            trackStats.FrameHeight = FrameHeight;
            trackStats.FrameRate = FrameRate;
            trackStats.FramesEncoded = FramesEncoded;
        }

        /// <summary>
        /// Processes multiple control frames.
        /// </summary>
        /// <param name="controlFrames">The control frames.</param>
        protected override void DoProcessControlFrames(MediaControlFrame[] controlFrames)
        {
            // -1 means no SSRC is known, in which case feedback addressed to any media source is
            // accepted. Otherwise the feedback's media source must match.
            long mediaSourceSsrc = OutputSynchronizationSource;
            foreach (MediaControlFrame controlFrame in controlFrames)
            {
                // Each frame is filtered by payload type, then by feedback message type, then
                // cast. A frame whose cast fails is ignored.
                if (controlFrame.PayloadType == PayloadSpecificControlFrame.RegisteredPayloadType)
                {
                    PayloadSpecificControlFrame payloadSpecFC = controlFrame as PayloadSpecificControlFrame;
                    if (payloadSpecFC != null)
                    {
                        if (payloadSpecFC.FeedbackMessageType == PliControlFrame.RegisteredFeedbackMessageType)
                        {
                            PliControlFrame pliFC = controlFrame as PliControlFrame;
                            if (pliFC != null)
                            {
                                if (mediaSourceSsrc == -1 || pliFC.MediaSourceSynchronizationSource == mediaSourceSsrc)
                                {
                                    // PLI, FIR and LRR are all handled the same way: they set
                                    // ForceKeyFrame for the subclass to act on.
                                    ForceKeyFrame = true;
                                    _log.Debug("Processing picture loss indication (PLI).");
                                }
                            }
                        }
                        else if (payloadSpecFC.FeedbackMessageType == FirControlFrame.RegisteredFeedbackMessageType)
                        {
                            FirControlFrame firFC = controlFrame as FirControlFrame;
                            if (firFC != null)
                            {
                                if (mediaSourceSsrc == -1 || firFC.MediaSourceSynchronizationSource == mediaSourceSsrc)
                                {
                                    ForceKeyFrame = true;
                                    _log.Debug("Processing full intra request (FIR).");
                                }
                            }
                        }
                        else if (payloadSpecFC.FeedbackMessageType == LrrControlFrame.RegisteredFeedbackMessageType)
                        {
                            LrrControlFrame lrrFC = controlFrame as LrrControlFrame;
                            if (lrrFC != null)
                            {
                                if (mediaSourceSsrc == -1 || lrrFC.MediaSourceSynchronizationSource == mediaSourceSsrc)
                                {
                                    ForceKeyFrame = true;
                                    _log.Debug("Processing layer refresh request (LRR).");
                                }
                            }
                        }
                    }
                }
            }

            // Every control frame, handled or not, is still passed to the base class after this
            // pass.
            base.DoProcessControlFrames(controlFrames);
        }
        
        private MediaControlFrame[] CreateMediaControlFramesArray(int length)
        {
            return new MediaControlFrame[length];
        }

        private static ILog _log = Log.GetLogger(typeof(VideoEncoder));
    }
}
