using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a base audio encoder for encoding uncompressed audio buffers to compressed ones.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AudioEncoder
        : AudioPipe
    {
        /// <summary>
        /// Gets the minimum codec bitrate. If negative, the lower bitrate is not constrained.
        /// </summary>
        public virtual int MinCodecBitrate
        {
            get { return Int32Library.NegativeOne; }
        }

        /// <summary>
        /// Gets the maximum codec bitrate. If negative, the upper  bitrate is not constrained.
        /// </summary>
        public virtual int MaxCodecBitrate
        {
            get { return Int32Library.NegativeOne; }
        }

        /// <summary>
        /// Gets or sets if the output bitrate is constrained to the target bitrate.
        /// If <c>true</c>, the output will be constrained to the target bitrate.
        /// If <c>false</c>, the output can be smaller and larger than the target bitrate.
        /// </summary>
        public bool StaticOutputBitrate
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the minimum input bitrate, in bits-per-second. If negative, the lower bitrate is not constrained.
        /// </summary>
        public override int MinInputBitrate
        {
            get { return Int32Library.NegativeOne; }
        }

        /// <summary>
        /// Gets the maximum input bitrate, in bits-per-second. If negative, the upper bitrate is not constrained.
        /// </summary>
        public override int MaxInputBitrate
        {
            get { return Int32Library.NegativeOne; }
        }

        /// <summary>
        /// Gets the minimum output bitrate, in bits-per-second. If negative, the lower bitrate is not constrained.
        /// </summary>
        public override int MinOutputBitrate
        {
            get
            {
                // Starts from the codec minimum, and unless the output is static, raises it to the
                // largest minimum any output accepts.
                int minOutputBitrate = MinCodecBitrate;
                if (!StaticOutputBitrate)
                {
                    // With no outputs, the codec minimum is returned unchanged.
                    foreach (var output in Outputs)
                    {
                        minOutputBitrate = ConstraintUtility.Max(minOutputBitrate, output.MinInputBitrate);
                    }
                }
                return minOutputBitrate;
            }
        }

        /// <summary>
        /// Gets the maximum output bitrate, in bits-per-second. If negative, the upper  bitrate is not constrained.
        /// </summary>
        public override int MaxOutputBitrate
        {
            get
            {
                // Starts from the target rather than a codec maximum, so the target acts as the
                // ceiling, and each output's maximum can only lower it.
                int maxOutputBitrate = TargetOutputBitrate;
                if (!StaticOutputBitrate)
                {
                    foreach (var output in Outputs)
                    {
                        maxOutputBitrate = ConstraintUtility.Min(maxOutputBitrate, output.MaxInputBitrate);
                    }
                }
                return maxOutputBitrate;
            }
        }

        /// <summary>
        /// Gets the target output bitrate.
        /// </summary>
        public override int TargetOutputBitrate
        {
            get { return TargetBitrate; }
            protected set { TargetBitrate = value; }
        }

        int _TargetBitrate = Int32Library.NegativeOne;
        /// <summary>
        /// Gets or sets the target bitrate.
        /// </summary>
        public virtual int TargetBitrate
        {
            // The stored value is kept raw, and the clamp to the codec range is applied on every
            // read, so a later change to the codec limits changes the result without setting the
            // value again.
            get { return ConstraintUtility.Clamp(_TargetBitrate, MinCodecBitrate, MaxCodecBitrate); }
            set { _TargetBitrate = value; }
        }

        int _Bitrate = Int32Library.NegativeOne;
        /// <summary>
        /// Gets the current bitrate. This will be negative until encoding has actually begun and a real bitrate has been measured.
        /// </summary>
        public virtual int Bitrate
        {
            // Clamped the same way as the target, so a stored negative value still reads as
            // negative only while the codec range allows it.
            get { return ConstraintUtility.Clamp(_Bitrate, MinCodecBitrate, MaxCodecBitrate); }
            protected set { _Bitrate = value; }
        }

        /// <summary>
        /// Atomic because frames may be raised from a different thread than the one that reads the
        /// stats.
        /// </summary>
        AtomicLong _FramesEncoded = new AtomicLong();

        /// <summary>
        /// Creates an audio encoder.
        /// </summary>
        /// <param name="inputFormat">Input format.</param>
        /// <param name="outputFormat">Output format.</param>
        public AudioEncoder(AudioFormat inputFormat, AudioFormat outputFormat)
            : base(inputFormat, outputFormat)
        {
        }

        protected override void RaiseFrame(AudioFrame frame)
        {
            // Counted before passing the frame on, so the count includes frames that downstream
            // rejects.
            _FramesEncoded.Increment();
            base.RaiseFrame(frame);
        }

        /// <summary>
        /// Gets the number of frames encoded.
        /// </summary>
        public long FramesEncoded
        {
            get { return _FramesEncoded.Value; }
        }

        protected override void DoProcessTrackStatsFromOutput(MediaTrackStats trackStats)
        {
            base.DoProcessTrackStatsFromOutput(trackStats);
            // Set after the base call, so this value replaces any frame count the base wrote.
            trackStats.FramesEncoded = FramesEncoded;
        }
    }
}
