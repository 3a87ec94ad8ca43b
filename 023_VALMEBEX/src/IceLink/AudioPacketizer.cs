/*
 * Base pipe for audio packetizers that fixes both formats at construction: the input is an
 * unpacketized clone keeping its byte order, and the output is a packetized big-endian clone.
 * Frames passing through ProcessFrame are counted, and that count is written into track stats as
 * frames sent.
 */
namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a base audio packetizer which can pass through audio buffers.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AudioPacketizer
        : AudioPipe
    {
        protected override bool AllowDiagnosticTimer
        {
            get { return false; }
        }

        /// <summary>
        /// Works on a clone, so setting the packetized flag and byte order leaves the caller's
        /// format unchanged.
        /// </summary>
        static AudioFormat CloneFormat(AudioFormat format, bool isPacketized, bool littleEndian)
        {
            var clone = format.Clone();
            clone.IsPacketized = isPacketized;
            clone.LittleEndian = littleEndian;
            return clone;
        }

        /// <summary>
        /// The input side stays unpacketized with the caller's byte order; null passes through as
        /// null.
        /// </summary>
        static AudioFormat PrepareInputFormat(AudioFormat format)
        {
            if (format != null)
            {
                return AudioPacketizer.CloneFormat(format, false, format.LittleEndian);
            }
            return null;
        }

        /// <summary>
        /// The output side is packetized and big-endian (LittleEndian false), whatever the source
        /// format says; null passes through as null.
        /// </summary>
        static AudioFormat PrepareOutputFormat(AudioFormat format)
        {
            if (format != null)
            {
                return AudioPacketizer.CloneFormat(format, true, false);
            }
            return null;
        }

        /// <summary>
        /// Creates an audio packetizer.
        /// </summary>
        /// <param name="format"></param>
        public AudioPacketizer(AudioFormat format)
            : base(AudioPacketizer.PrepareInputFormat(format), AudioPacketizer.PrepareOutputFormat(format))
        {
        }

        /// <summary>
        /// Creates an audio packetizer.
        /// </summary>
        /// <param name="inputFormat"></param>
        /// <param name="outputFormat"></param>
        public AudioPacketizer(AudioFormat inputFormat, AudioFormat outputFormat)
            : base(AudioPacketizer.PrepareInputFormat(inputFormat), AudioPacketizer.PrepareOutputFormat(outputFormat))
        {
        }

        /// <summary>
        /// Creates an audio packetizer.
        /// </summary>
        /// <param name="input"></param>
        public AudioPacketizer(IAudioOutput input)
            : base(AudioPacketizer.PrepareInputFormat(input.OutputFormat), AudioPacketizer.PrepareOutputFormat(input.OutputFormat))
        {
            // Both formats come from the input's output format; the input is registered after the
            // base constructor has set them.
            AddInput(input);
        }

        AtomicLong _FramesSent = new AtomicLong();

        /// <summary>
        /// Every frame offered here is counted before delegating, whatever the base call then
        /// returns.
        /// </summary>
        public override bool ProcessFrame(AudioFrame frame)
        {
            _FramesSent.Increment();
            return base.ProcessFrame(frame);
        }

        /// <summary>
        /// Gets the number of frames sent.
        /// </summary>
        public long FramesSent
        {
            get { return _FramesSent.Value; }
        }

        protected override void DoProcessTrackStatsFromOutput(MediaTrackStats trackStats)
        {
            base.DoProcessTrackStatsFromOutput(trackStats);
            trackStats.FramesSent = FramesSent;
        }
    }
}
