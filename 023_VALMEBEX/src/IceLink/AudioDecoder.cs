using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An audio decoder.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AudioDecoder : AudioPipe
    {
        /// <summary>
        /// Gets or sets whether or not packet loss concealment (PLC) is disabled.
        /// </summary>
        public bool DisablePlc { get; set; }

        /// <summary>
        /// Gets the minimum input bitrate.
        /// </summary>
        public override int MinInputBitrate
        {
            get
            {
                return -1;
            }
        }

        /// <summary>
        /// Gets the maximum input bitrate.
        /// </summary>
        public override int MaxInputBitrate
        {
            get
            {
                return -1;
            }
        }

        /// <summary>
        /// Gets the minimum output bitrate.
        /// </summary>
        public override int MinOutputBitrate
        {
            get
            {
                return -1;
            }
        }

        /// <summary>
        /// Gets the maximum output bitrate.
        /// </summary>
        public override int MaxOutputBitrate
        {
            get
            {
                return -1;
            }
        }

        /// <summary>
        /// Defines whether the first frame has been decoded.
        /// </summary>
        private bool _FirstFrameDecoded;

        /// <summary>
        /// Initializes a new instance of the AudioDecoder class with a specified input and output format.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        /// <param name="outputFormat">The output format.</param>
        public AudioDecoder(AudioFormat inputFormat, AudioFormat outputFormat)
            : base(inputFormat, outputFormat)
        {
            DisablePlc = !outputFormat.IsPcm;
        }

        /// <summary>
        /// The timestamp of the last frame decoded. Useful for calculating
        /// whether or not frames were lost and whether or not we need to
        /// do Plc.
        /// </summary>
        private long _DecoderLastTimestamp = -1;

        /// <summary>
        /// The duration of the last frame decoded. Useful for calculating
        /// whether or not frames were lost and whether or not we need to
        /// do Plc.
        /// </summary>
        private int _DecoderLastDuration = -1;

        protected int MissingDuration { get; set; }

        /// <summary>
        /// Processes a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <returns>True if the frame was processed.</returns>
        public override bool ProcessFrame(AudioFrame frame)
        {
            if (OutputFormat.IsPcm && _DecoderLastTimestamp != -1 && _DecoderLastDuration != -1)
            {
                MissingDuration = (int)(((frame.Timestamp - _DecoderLastTimestamp) * 1000 / Config.ClockRate) - _DecoderLastDuration);
            }

            return base.ProcessFrame(frame);
        }

        /// <summary>
        /// The number of audio frames decoded.
        /// </summary>
        private AtomicLong _FramesDecoded = new AtomicLong();

        /// <summary>
        /// Raises a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        protected override void RaiseFrame(AudioFrame frame)
        {
            // Decode stats.
            _FramesDecoded.Increment();
            if (!_FirstFrameDecoded)
            {
                _FirstFrameDecoded = true;
                RaiseControlFrame(new StatControlFrame()
                {
                    Type = StatControlFrameType.FrameDecoded,
                    Timestamp = ManagedStopwatch.GetTimestamp()
                });
            }

            // Save most recent duration.
            if (OutputFormat.IsPcm)
            {
                _DecoderLastTimestamp = frame.Timestamp;
                _DecoderLastDuration = frame.Duration;
            }

            // Packet loss concealment handling.
            if (!DisablePlc && MissingDuration > 0)
            {
                var plcFrame = frame.Clone();
                plcFrame.RemoveBuffers();
                AudioBuffer plcBuffer = GeneratePlc(MissingDuration);
                plcFrame.AddBuffer(plcBuffer);
                plcFrame.Duration = MissingDuration;
                base.RaiseFrame(plcFrame);
                plcBuffer.Free();
            }

            // Raise frame.
            base.RaiseFrame(frame);
        }

        /// <summary>
        /// Generates a PCM buffer during missing duration (packet loss concealment).
        /// </summary>
        /// <param name="duration">The duration.</param>
        /// <returns>The audio buffer.</returns>
        protected AudioBuffer GeneratePlc(int duration)
        {
            return new AudioBuffer(DataBufferPool.Instance.Take(SoundUtility.CalculateDataLength(duration, Config), OutputFormat.LittleEndian), OutputFormat)
            {
                GeneratedByPlc = true
            };
        }

        /// <summary>
        /// Gets a count of the total frames decoded.
        /// </summary>
        public long FramesDecoded
        {
            get
            {
                return _FramesDecoded.Value;
            }
        }

        /// <summary>
        /// Processes track stats from the input.
        /// </summary>
        /// <param name="trackStats">The track stats.</param>
        protected override void DoProcessTrackStatsFromInput(MediaTrackStats trackStats)
        {
            base.DoProcessTrackStatsFromInput(trackStats);

            trackStats.FramesDecoded = FramesDecoded;
        }
    }
}
