/*
 * Reassembles a stream of ordered RTP video fragments into whole encoded frames and passes each
 * complete frame downstream. DoProcessFrame handles one packet per call: it checks sequence order,
 * turns the packet into a fragment through the subclass, and collects fragments in
 * PendingFragments until a frame is complete. A sequence gap or an unfinished frame discards what
 * was pending and counts a dropped frame. Until a key frame has been assembled, finished frames
 * are withheld and a key frame request goes back upstream. The received, dropped and corrupted
 * counters are copied into the track stats.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Depacketizes a stream of video fragments.
    /// </summary>
    [ComVisible(true)]
    public abstract class VideoDepacketizer<TFragment> : VideoPipe
        where TFragment : VideoFragment
    {
        /// <summary>
        /// Holds -1 until the first packet arrives and then the sequence number of the last packet
        /// that was accepted.
        /// </summary>
        private long LastSequenceNumber = -1;
        /// <summary>
        /// Holds the fragments of the frame being assembled. Each one has had Keep called, and
        /// every path that removes a fragment calls Free and Destroy on it.
        /// </summary>
        private List<TFragment> PendingFragments = new List<TFragment>();

        private bool _DelayDepacketizeOnPendingKeyFrame = true;
        private AtomicLong _FramesReceived = new AtomicLong();
        private AtomicLong _FramesDropped = new AtomicLong();
        private AtomicLong _FramesCorrupted = new AtomicLong();

        /// <summary>
        /// Sends a key frame request, once per frame.
        /// </summary>
        /// <param name="reason">The reason.</param>
        protected void SendKeyFrameRequest(string reason)
        {
            // The flag is cleared at the start of every DoProcessFrame call, so one packet sends
            // at most one request even when it both reveals a gap and completes a non-key frame.
            if (!_SentKeyFrameRequestForCurrentFrame)
            {
                _SentKeyFrameRequestForCurrentFrame = true;

                IVideoOutput input = Input;
                // A PLI is sent once any key frame has been seen or when there is no input. Before
                // the first key frame, a FIR carrying the input's CCM sequence number is sent
                // instead.
                if (KeyFrameEverReceived || input == null)
                {
                    if(_log.IsVerboseEnabled) { _log.Verbose(String.Format("Video decoder raising picture loss indication (PLI). {0}", reason)); }

                    RaiseControlFrame(new PliControlFrame());
                }
                else
                {
                    if (_log.IsVerboseEnabled) { _log.Verbose(String.Format("Video decoder raising full intra request (FIR). {0}", reason)); }

                    RaiseControlFrame(new FirControlFrame(input.GetCcmSequenceNumber()));
                }
                // Clearing this turns DelayDepacketize back on, so when
                // DelayDepacketizeOnPendingKeyFrame is set, assembled frames are withheld until
                // the next key frame.
                KeyFrameReceived = false;
            }
        }
        
        /// <summary>
        /// Indicates whether the specified buffer is a key frame.
        /// </summary>
        /// <param name="inputBuffer">The input buffer.</param>
        /// <returns>Whether the specified buffer is a key frame.</returns>
        protected abstract bool IsKeyFrame(DataBuffer inputBuffer);
        
        /// <summary>
        /// Creates a fragment.
        /// </summary>
        /// <param name="header">The header.</param>
        /// <param name="dataBuffer">The data buffer.</param>
        /// <returns>The fragment.</returns>
        protected abstract TFragment DoCreateFragment(RtpPacketHeader header, DataBuffer dataBuffer);

        private volatile bool KeyFrameReceived;
        private volatile bool KeyFrameEverReceived;
        private volatile bool _SentKeyFrameRequestForCurrentFrame;

        /// <summary>
        /// Whether to allow the diagnostic timer.
        /// </summary>
        protected override bool AllowDiagnosticTimer
        {
            get { return false; }
        }

        private static VideoFormat CloneFormat(VideoFormat format, bool isPacketized)
        {
            VideoFormat newFormat = format.Clone();
            // The input side is flagged as packetized and the output side as not, so the same
            // format yields the two ends of this pipe.
            newFormat.IsPacketized = isPacketized;
            return newFormat;
        }

        private static VideoFormat PrepareInputFormat(VideoFormat format)
        {
            // A null format passes through as null.
            if (format != null)
            {
                return CloneFormat(format, true);
            }
            return null;
        }

        private static VideoFormat PrepareOutputFormat(VideoFormat format)
        {
            if (format != null)
            {
                return CloneFormat(format, false);
            }
            return null;
        }

        /// <summary>
        /// Constructs an instance of video depacketizer.
        /// </summary>
        /// <param name="format">The format.</param>
        public VideoDepacketizer(VideoFormat format) :
            base(PrepareInputFormat(format), PrepareOutputFormat(format))
        {
        }

        /// <summary>
        /// Constructs an instance of video depacketizer.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        /// <param name="outputFormat">The output format.</param>
        public VideoDepacketizer(VideoFormat inputFormat, VideoFormat outputFormat) :
            base(PrepareInputFormat(inputFormat), PrepareOutputFormat(outputFormat))
        {
        }

        /// <summary>
        /// Constructs an instance of video depacketizer.
        /// </summary>
        /// <param name="input">The input.</param>
        public VideoDepacketizer(IVideoOutput input) :
            base(PrepareInputFormat(input.OutputFormat), PrepareOutputFormat(input.OutputFormat))
        {
            // The formats are taken from input.OutputFormat before the input is added, so a null
            // input fails in the base constructor call before this line runs.
            AddInput(input);
        }

        /// <summary>
        /// Processes a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            _SentKeyFrameRequestForCurrentFrame = false;

            long seqNum = inputBuffer.SequenceNumber;
            if (LastSequenceNumber == -1)
            {
                // Seeding one below the first sequence number makes the first gap check see a
                // difference of exactly 1.
                LastSequenceNumber = seqNum - 1;
            }

            // Duplicate or reordered packets are not tolerated, and the exception propagates to
            // the caller.
            if (seqNum <= LastSequenceNumber)
            {
                throw new Exception("Video depacketizer cannot process unordered packets.");
            }

            TFragment fragment = DoCreateFragment(inputBuffer.RtpHeader, inputBuffer.DataBuffer);
            // A malformed packet gives a fragment without a buffer; it is skipped like a lost one.
            if (fragment.Buffer == null)
            {
                return;
            }
            // The fragment's buffer is held here so it outlives this call while it waits in
            // PendingFragments.
            fragment.Buffer.Keep();
            
            // Example: last accepted 10 and this packet 13 gives a difference of 3, so two packets
            // were lost. A key frame is requested, the partial frame is discarded and one drop is
            // counted.
            if ((seqNum - LastSequenceNumber) > 1)
            {
                SendKeyFrameRequest("Video depacketizer needs keyframe.");
                
                foreach (TFragment pendingFragment in PendingFragments)
                {
                    pendingFragment.Buffer.Free();
                    pendingFragment.Destroy();
                }
                PendingFragments.Clear();

                _FramesDropped.Increment();

                // A continuation fragment after a gap cannot be used. The method returns before
                // LastSequenceNumber advances, so the next packet is also measured against the
                // older number.
                if (!fragment.First)
                {
                    fragment.Buffer.Free();
                    fragment.Destroy();
                    return;
                }
            }

            LastSequenceNumber = seqNum;

            // A continuation fragment with no frame start is counted as corrupted and ignored.
            if (PendingFragments.Count == 0 && !fragment.First)
            {
                _FramesCorrupted.Increment();
                if (_log.IsDebugEnabled) { _log.Debug(String.Format("Video depacketizer is ignoring unrecognized video packet ({0} bytes).", fragment.Buffer.Length.ToString())); }
                fragment.Buffer.Free();
                fragment.Destroy();
                return;
            }
            else if(PendingFragments.Count > 0 && fragment.First)
            {
                foreach (TFragment pendingFragment in PendingFragments)
                {
                    pendingFragment.Buffer.Free();
                    pendingFragment.Destroy();
                }
                PendingFragments.Clear();
                
                _FramesDropped.Increment();
            }

            PendingFragments.Add(fragment);

            // Fragments are only added when the list is non-empty or the fragment is a frame
            // start, so the first pending fragment always has First set.
            TFragment firstFragment = PendingFragments[0];
            TFragment lastFragment = PendingFragments[PendingFragments.Count - 1];

            if (firstFragment.First && lastFragment.Last)
            {
                // Example: three fragments of 1200, 1200 and 400 bytes give 2800, and a buffer of
                // exactly that size is taken from the pool.
                int totalCopiedLength = 0;
                foreach (TFragment copyFragment in PendingFragments)
                {
                    totalCopiedLength = totalCopiedLength + copyFragment.Buffer.Length;
                }

                int offset = 0;
                DataBuffer rtpPacketData = DataBufferPool.Instance.Take(totalCopiedLength);
                foreach (TFragment copyFragment in PendingFragments)
                {
                    // The out parameter returns the position for the next fragment, so the
                    // fragments are laid end to end in arrival order. Each source buffer is
                    // released as soon as it has been copied.
                    rtpPacketData.Write(copyFragment.Buffer, offset, out offset);
                    copyFragment.Buffer.Free();
                    copyFragment.Destroy();
                }
                PendingFragments.Clear();

                if (DelayDepacketize)
                {
                    // The key frame check is made on the whole assembled frame, not on single
                    // fragments.
                    if (!IsKeyFrame(rtpPacketData))
                    {
                        SendKeyFrameRequest("Video depacketizer needs keyframe.");
                    }
                    else
                    {
                        KeyFrameReceived = true;

                        // The first key frame only sets the flag. Each later one increments the
                        // input's CCM sequence number.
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

                _FramesReceived.Increment();
                // This is read again after KeyFrameReceived may have just been set, so a key frame
                // that lifts the gate is raised in the same call. Frames withheld while waiting
                // still count as received and also as dropped.
                if (DelayDepacketize)
                {
                    _FramesDropped.Increment();
                }
                else
                {
                    // The frame takes its width and height from the incoming buffer and its format
                    // from the non-packetized output format.
                    frame.AddBuffer(new VideoBuffer(inputBuffer.Width, inputBuffer.Height, rtpPacketData, OutputFormat));

                    RaiseFrame(frame);
                }
                // This releases the reference obtained from DataBufferPool.Instance.Take above.
                rtpPacketData.Free();
            }
            else if (PendingFragments[PendingFragments.Count - 1].Last)
            {
                foreach (TFragment copyFragment in PendingFragments)
                {
                    copyFragment.Buffer.Free();
                    copyFragment.Destroy();
                }
                PendingFragments.Clear();
            }
        }
        
        /// <summary>
        /// Whether to automatically delay depacketize until a key frame has been received.
        /// </summary>
        public bool DelayDepacketizeOnPendingKeyFrame
        {
            get { return _DelayDepacketizeOnPendingKeyFrame; }
            set { _DelayDepacketizeOnPendingKeyFrame = value; }
        }

        /// <summary>
        /// Whether to delay depacketize.
        /// </summary>
        protected bool DelayDepacketize
        {
            // True when the option is on and no key frame has been assembled since the last key
            // frame request.
            get { return DelayDepacketizeOnPendingKeyFrame && !KeyFrameReceived; }
        }

        /// <summary>
        /// The frames received.
        /// </summary>
        public long FramesReceived { get { return _FramesReceived.Value; } }

        /// <summary>
        /// The frames dropped.
        /// </summary>
        public long FramesDropped { get { return _FramesDropped.Value; } }

        /// <summary>
        /// The frames corrupted.
        /// </summary>
        public long FramesCorrupted { get { return _FramesCorrupted.Value; } }

        /// <summary>
        /// Processes track stats from the input.
        /// </summary>
        /// <param name="trackStats">The track stats.</param>
        protected override void DoProcessTrackStatsFromInput(MediaTrackStats trackStats)
        {
            // The base values are filled in first, and then the depacketizer's own counters are
            // added.
            base.DoProcessTrackStatsFromInput(trackStats);

            trackStats.FramesReceived = FramesReceived;
            trackStats.FramesDropped = FramesDropped;
            trackStats.FramesCorrupted = FramesCorrupted;
        }

        /// <summary>
        /// The logger is created from the open generic type, so one logger serves every TFragment.
        /// </summary>
        private static ILog _log = Log.GetLogger(typeof(VideoDepacketizer<>));
    }
}
