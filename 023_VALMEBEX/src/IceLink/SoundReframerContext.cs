/*
 * Regroups incoming PCM audio into frames of one fixed duration and raises each through OnFrame,
 * with timestamps taken from a running end position. ProcessFrame is the entry point. It assigns
 * wall-clock timestamps through AutoTimestamp when frames arrive without one, zero-fills any gap
 * before the frame, hands the data to the private DoProcessFrame, and then advances the end
 * position by the input's length. DoProcessFrame gathers bytes in a single pending buffer and
 * raises a new frame each time that buffer fills, so partial data carries over to the next call.
 * After AutoTimestamp has run once, every later frame is auto-timestamped, even if it carries its
 * own timestamp.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A sound reframer context.
    /// </summary>
    [ComVisible(true)]
    public class SoundReframerContext
    {
        /// <summary>
        /// Gets the frame duration.
        /// </summary>
        /// <value>The frame duration.</value>
        public int FrameDuration { get; private set; }

        /// <summary>
        /// Gets the audio configuration.
        /// </summary>
        /// <value>The audio configuration.</value>
        public AudioConfig Config { get; private set; }

        /// <summary>
        /// Gets or sets whether the auto-timestamping should use timestamp resetting.
        /// </summary>
        /// <value>Whether the auto-timestamping should use timestamp resetting.</value>
        public bool DisableTimestampReset { get; set; }

        /// <summary>
        /// Milliseconds; AutoTimestamp resyncs to the wall clock when timestamps fall behind it by
        /// more than this.
        /// </summary>
        private int _TimestampResetInterval = 1000;

        /// <summary>
        /// Gets or sets the gap duration which would trigger a timestamp resync.
        /// </summary>
        /// <value>The gap duration which would trigger a timestamp resync.</value>
        public int TimestampResetInterval
        {
            get
            {
                return _TimestampResetInterval;
            }
            set
            {
                _TimestampResetInterval = value;
            }
        }

        /// <summary>
        /// Gets or sets whether to force a timestamp reset on the next frame. This is automatically reset after the event is raised.
        /// </summary>
        /// <value>Whether to force a timestamp reset on the next frame.</value>
        public bool ForceTimestampReset { get; set; }

        /// <summary>
        /// Occurs when a frame has been re-framed.
        /// </summary>
        public event Action1<AudioFrame> OnFrame;

        /// <summary>
        /// Holds exactly one output frame of bytes; _PendingDataOffset is how many of them are
        /// filled.
        /// </summary>
        private DataBuffer _PendingData;
        private int _PendingDataOffset;

        /// <summary>
        /// The -1 values are placeholders; the constructor always sets these three.
        /// </summary>
        private int _FrameDataLength = -1;
        private int _FrameTimestampDelta = -1;
        private int _FrameSystemTimestampDelta = -1;

        /// <summary>
        /// Timestamp and system timestamp just past the last data taken in; -1 until the first
        /// frame is seen.
        /// </summary>
        private long _EndTimestamp = -1;
        private long _EndSystemTimestamp = -1;

        /// <summary>
        /// Set by AutoTimestamp and never cleared.
        /// </summary>
        private bool _AutoTimestamping;
        private long _AutoBaseSystemTimestamp = -1;
        private long _AutoBaseTimestamp = -1;
        /// <summary>
        /// Unwrapped; the 32-bit wrap applies only to the value AutoTimestamp returns.
        /// </summary>
        private long _NextAutoTimestamp;
        private long _LastAutoTimestamp = -1;
        private bool _TimestampWarned;

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundReframerContext" /> class using the specified frame duration and audio configuration.
        /// </summary>
        /// <param name="frameDuration">The frame duration.</param>
        /// <param name="config">The audio configuration.</param>
        public SoundReframerContext(int frameDuration, AudioConfig config)
        {
            if (frameDuration <= 0)
            {
                frameDuration = 20;
            }

            FrameDuration = frameDuration;
            Config = config;

            // Bytes per output frame, at 2 bytes per sample per channel: 48000 Hz, 2 channels, 20
            // ms gives 48000*2*2*20/1000 = 3840 bytes and a timestamp delta of 960.
            _FrameDataLength = Config.ClockRate * Config.ChannelCount * 2 * FrameDuration / Constants.MillisecondsPerSecond;
            _FrameTimestampDelta = (FrameDuration * Config.ClockRate) / Constants.MillisecondsPerSecond;
            _FrameSystemTimestampDelta = FrameDuration * Constants.TicksPerMillisecond;
            _PendingData = DataBuffer.Allocate(_FrameDataLength, true);
        }

        /// <summary>
        /// Processes the frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        public void ProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            var inputData = inputBuffer.DataBuffer;

            var inputTimestampDelta = SoundUtility.CalculateTimestampDeltaFromDataLength(inputData.Length, Config.ChannelCount);
            // Once auto-timestamping has started, it stays on so that real and generated
            // timestamps are never mixed.
            if (frame.Timestamp == -1 || _AutoTimestamping)
            {
                frame.Timestamp = AutoTimestamp(inputTimestampDelta);

                if (_AutoBaseTimestamp == -1)
                {
                    _AutoBaseTimestamp = frame.Timestamp;
                }

                // System timestamps are derived from the first auto timestamp and the wall-clock
                // base AutoTimestamp recorded.
                frame.SystemTimestamp = AudioFrame.CalculateSystemTimestamp(_AutoBaseSystemTimestamp, frame.Timestamp, Config.ClockRate, _AutoBaseTimestamp);

                if (!_TimestampWarned)
                {
                    _TimestampWarned = true;
                    _log.Debug("Audio frames are being processed without timestamps. This can result in unexpected delay and synchronization issues with remote playback. Enabling auto-timestamping in an attempt to compensate.");
                }
            }

            // The first frame seeds the end position, so no gap is detected for it.
            if (_EndTimestamp == -1)
            {
                _EndTimestamp = frame.Timestamp;
                _EndSystemTimestamp = frame.SystemTimestamp;

                if (_EndSystemTimestamp == -1)
                {
                    _EndSystemTimestamp = ManagedStopwatch.GetTimestamp();
                    _log.Debug(String.Format("Audio frames are being processed without system timestamps. This can result in unexpected delay and synchronization issues with remote playback. Assuming base system timestamp of {0}.", _EndSystemTimestamp.ToString()));
                }
            }

            // A positive delta means the frame starts after the data already taken in. Zero or
            // negative values (contiguous or overlapping) skip padding.
            var timestampDelta = (int)(frame.Timestamp - _EndTimestamp);
            if (timestampDelta > 0)
            {
                var dataLength = SoundUtility.CalculateDataLengthFromTimestampDelta(timestampDelta, Config.ChannelCount);

                // make sure we do not exceed a frame
                var length = SoundUtility.CalculateTimestampDeltaFromDataLength(_PendingDataOffset, Config.ChannelCount) + timestampDelta;
                // The gap plus pending data still fits within one frame, so the gap is appended as
                // zeros.
                if (length < _FrameTimestampDelta)
                {
                    _PendingData.Set(0, _PendingDataOffset, dataLength);
                    _PendingDataOffset += dataLength;
                }
                else
                {
                    // Otherwise only the remainder past whole frames is kept as zeros from the
                    // start, and pending data is dropped. With 1920 of 3840 bytes pending and a
                    // 3840-byte gap, the offset becomes 5760 % 3840 = 1920.
                    _PendingDataOffset = (_PendingDataOffset + dataLength) % _PendingData.Length;
                    _PendingData.Set(0, 0, _PendingDataOffset);
                }

                _EndTimestamp += timestampDelta;
                _EndSystemTimestamp += SoundUtility.CalculateSystemTimestampDeltaFromTimestampDelta(timestampDelta, Config.ClockRate);

                // Gaps are only logged for caller-supplied timestamps; auto timestamps would
                // report wall-clock jitter.
                if (Log.IsInfoEnabled && !_AutoTimestamping && SoundUtility.CalculateDurationFromTimestampDelta(timestampDelta, Config.ClockRate) > FrameDuration)
                {
                    Log.Info(String.Format("Audio gap detected ({0} samples at {1}Hz = {2}ms).", timestampDelta.ToString(), Config.ClockRate.ToString(), SoundUtility.CalculateDurationFromTimestampDelta(timestampDelta, Config.ClockRate).ToString()));
                }
            }

            // This must run before the end position is advanced, because DoProcessFrame reads
            // _EndTimestamp as the timestamp where this input starts.
            DoProcessFrame(frame, inputBuffer, inputData);

            _EndTimestamp += inputTimestampDelta;
            _EndSystemTimestamp += SoundUtility.CalculateSystemTimestampDeltaFromTimestampDelta(inputTimestampDelta, Config.ClockRate);
        }

        private void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer, DataBuffer inputDataBuffer)
        {
            // Fast path: a frame that already has the target duration, with nothing pending, is
            // passed on as is, with only its timestamps replaced.
            if (frame.Duration == FrameDuration && _PendingDataOffset == 0)
            {
                var timestamp = _EndTimestamp;
                var systemTimestamp = _EndSystemTimestamp;

                frame.Timestamp = timestamp;
                frame.SystemTimestamp = systemTimestamp;
                Raise(frame);

                return;
            }

            var inputDataOffset = 0;

            // The pending bytes come before this input, so the next emitted frame starts that far
            // before the end position.
            var pendingDataTimestampDelta = SoundUtility.CalculateTimestampDeltaFromDataLength(_PendingDataOffset, Config.ChannelCount);
            var pendingFirstTimestamp = _EndTimestamp - pendingDataTimestampDelta;
            var pendingFirstSystemTimestamp = _EndSystemTimestamp - SoundUtility.CalculateSystemTimestampDeltaFromTimestampDelta(pendingDataTimestampDelta, Config.ClockRate);

            while (inputDataOffset < inputDataBuffer.Length)
            {
                var pendingSpaceAvailable = _PendingData.Length - _PendingDataOffset;

                // Copy only as much as fits in the current frame; the loop repeats for any
                // remaining input.
                var copyLength = MathAssistant.Min(inputDataBuffer.Length - inputDataOffset, pendingSpaceAvailable);
                _PendingData.Write(inputDataBuffer.Subset(inputDataOffset, copyLength), _PendingDataOffset);
                _PendingDataOffset += copyLength;
                inputDataOffset += copyLength;

                // With 3840-byte frames and 1920-byte inputs, the first call only fills half; the
                // second fills it and raises one frame stamped with the first input's start.
                if (_PendingData.Length == _PendingDataOffset)
                {
                    var newFrame = frame.Clone();
                    newFrame.Duration = FrameDuration;
                    newFrame.Timestamp = pendingFirstTimestamp;
                    newFrame.SystemTimestamp = pendingFirstSystemTimestamp;
                    newFrame.RemoveBuffers();
                    // The same _PendingData instance is wrapped in every emitted frame and is
                    // written into again after Raise returns and the offset resets.
                    newFrame.AddBuffer(new AudioBuffer(_PendingData, inputBuffer.Format));

                    // Each later frame from the same input starts one frame duration further on.
                    pendingFirstTimestamp += _FrameTimestampDelta;
                    pendingFirstSystemTimestamp += _FrameSystemTimestampDelta;

                    Raise(newFrame);
                    _PendingDataOffset = 0;
                }
            }
        }

        private void Raise(AudioFrame frame)
        {
            // Copying the delegate first keeps an unsubscribe between the null check and the call
            // from causing a null invocation.
            var onFrame = OnFrame;
            if (onFrame != null) { onFrame(frame); }
        }

        private static ILog _log = Log.GetLogger(typeof(SoundReframerContext));

        /// <summary>
        /// Auto-timestamp
        /// </summary>
        /// <param name="timestampDelta">The timestamp delta.</param>
        /// <returns></returns>
        protected long AutoTimestamp(int timestampDelta)
        {
            _AutoTimestamping = true;
            try
            {
                var timestampReset = ForceTimestampReset;
                var time = ManagedStopwatch.GetTimestamp();

                // The first call fixes the wall-clock base that elapsed time is measured from.
                if (_AutoBaseSystemTimestamp == -1)
                {
                    _AutoTimestamping = true;
                    _AutoBaseSystemTimestamp = time;
                }

                // Without a reset, timestamps continue contiguously from the end of the previous
                // input.
                var timestamp = _NextAutoTimestamp;

                if (!DisableTimestampReset)
                {
                    // Compares wall-clock time since the base with the time the timestamps account
                    // for; a positive difference means input has fallen behind real time.
                    var elapsedMilliseconds = (time - _AutoBaseSystemTimestamp) / Constants.TicksPerMillisecond;
                    var elapsedMillisecondsTimestampDelta = (timestamp * Constants.MillisecondsPerSecond) / Config.ClockRate;
                    var elapsedMillisecondsDelta = elapsedMilliseconds - elapsedMillisecondsTimestampDelta;

                    if (timestampReset)
                    {
                        if (Log.IsInfoEnabled)
                        {
                            Log.Info("Audio timestamp reset requested.");
                        }
                    }
                    else if (elapsedMillisecondsDelta > TimestampResetInterval)
                    {
                        timestampReset = true;
                        if (Log.IsInfoEnabled)
                        {
                            Log.Info(String.Format("Audio gap detected ({0} ms). Synchronizing timestamp with wall clock.", elapsedMillisecondsDelta.ToString()));
                        }
                    }

                    // A forced reset applies even when the drift is below the interval.
                    if (timestampReset)
                    {
                        timestamp = (elapsedMilliseconds * Config.ClockRate) / Constants.MillisecondsPerSecond;
                        // At 48000 Hz with 20 ms frames, 2510 ms elapsed gives 120480, rounded
                        // down to 120000, a multiple of 960.
                        timestamp = timestamp - (timestamp % _FrameTimestampDelta); // round down to nearest multiple
                        // Stepping forward by whole frames keeps timestamps strictly increasing
                        // after a reset.
                        while (timestamp <= _LastAutoTimestamp)
                        {
                            timestamp += _FrameTimestampDelta;
                        }
                    }
                }

                _NextAutoTimestamp = timestamp + timestampDelta;
                _LastAutoTimestamp = timestamp;

                // Wraps the returned value into the unsigned 32-bit range.
                while (timestamp >= (long)UInt32.MaxValue + 1)
                {
                    timestamp -= (long)UInt32.MaxValue + 1;
                }

                return timestamp;
            }
            finally
            {
                // Clearing this in finally ensures a forced reset applies to one call only, even
                // if that call throws.
                ForceTimestampReset = false;
            }
        }
    }
}
