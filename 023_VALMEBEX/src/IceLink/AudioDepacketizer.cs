using System.Linq;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An audio depacketizer.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class AudioDepacketizer : AudioPipe
	{
		/// <summary>
		/// To enable or disable the diagnostic timer for this element.
		/// </summary>
		protected override bool AllowDiagnosticTimer
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Works on a copy so the caller's format object is not altered.
		/// </summary>
		private static AudioFormat CloneFormat(AudioFormat format, bool isPacketized, bool littleEndian)
		{
			var clone = format.Clone();
			clone.IsPacketized = isPacketized;
			clone.LittleEndian = littleEndian;
			return clone;
		}

		private static AudioFormat PrepareInputFormat(AudioFormat format)
		{
			if (format != null)
			{
				// Input is marked packetized and big endian.
				return CloneFormat(format, true, false);
			}
			return null;
		}

		private static AudioFormat PrepareOutputFormat(AudioFormat format)
		{
			if (format != null)
			{
				// Output is unpacketized and keeps the format's own byte order.
				return CloneFormat(format, false, format.LittleEndian);
			}
			return null;
		}

		/// <summary>
		/// Atomic because frames may be raised on a different thread from the one reading stats.
		/// </summary>
		private AtomicLong _FramesReceived = new AtomicLong();

		/// <summary>
		/// Creates an instance of <c>AudioDepacketizer</c>.
		/// </summary>
		public AudioDepacketizer(AudioFormat format)
            : base(PrepareInputFormat(format), PrepareOutputFormat(format))
        { }

		/// <summary>
		/// Creates an instance of <c>AudioDepacketizer</c>.
		/// </summary>
		public AudioDepacketizer(AudioFormat inputFormat, AudioFormat outputFormat)
			: base(PrepareInputFormat(inputFormat), PrepareOutputFormat(outputFormat))
		{ }

		/// <summary>
		/// Creates an instance of <c>AudioDepacketizer</c>.
		/// </summary>
		/// <param name="input">The input.</param>
		public AudioDepacketizer(IAudioOutput input)
			: base(PrepareInputFormat(input.OutputFormat), PrepareOutputFormat(input.OutputFormat))
		{
			AddInput(input);
		}

		/// <summary>
		/// Raise an event with the provided output frame.
		/// </summary>
		/// <param name="frame">The audio frame to emit.</param>
		protected override void RaiseFrame(AudioFrame frame)
		{
			// Counted as frames leave the depacketizer, so the figure is frames emitted after
			// depacketizing.
			_FramesReceived.Increment();
			base.RaiseFrame(frame);
		}

		/// <summary>
		/// The number of frames received for processing.
		/// </summary>
		public long FramesReceived
		{
			get
			{
				return _FramesReceived.Value;
			}
		}

		/// <summary>
		/// Update a track stats object sourced from the input.
		/// </summary>
		/// <param name="trackStats">The track stats object.</param>
		protected override void DoProcessTrackStatsFromInput(MediaTrackStats trackStats)
		{
			base.DoProcessTrackStatsFromInput(trackStats);
			// Overrides the base value with this element's own count.
			trackStats.FramesReceived = FramesReceived;
		}
	}
}
