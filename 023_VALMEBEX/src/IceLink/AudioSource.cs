using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a source of audio.
	/// </summary>
	[ComVisible(true)]
	public abstract class AudioSource :
		MediaSource<IAudioOutput, IAudioInput, IAudioInputCollection, AudioSource, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>,
		IAudioOutput
	{
		private SoundReframerContext _ReframerContext;
		private double _Volume = 1;
		/// <summary>
		/// -1 means not yet set. Both base values are fixed by the first frame that carries a
		/// timestamp.
		/// </summary>
		private long _BaseTimestamp = -1;
		private long _BaseSystemTimestamp = -1;

		/// <summary>
		/// Gets or sets the volume.
		/// </summary>
		public double Volume
		{
			get
			{
				return _Volume;
			}
			set
			{
				// Clamps to the range 0 to 1, so 1.5 becomes 1 and -0.2 becomes 0.
				_Volume = MathAssistant.Min(MathAssistant.Max(value, 0), 1);
			}
		}

		/// <summary>
		/// Gets the output config, if any.
		/// </summary>
		public AudioConfig Config
		{
			get
			{
				var outputFormat = OutputFormat;
				if (outputFormat != null)
				{
					return outputFormat.Config;
				}
				else
				{
					// There is no output format, so there is no config to report.
					return null;
				}
			}
		}

		/// <summary>
		/// Creates a new instance of an audio source.
		/// </summary>
		public AudioSource(AudioFormat outputFormat)
			: this(outputFormat, 20)
		{
		}

		/// <summary>
		/// Creates a new instance of an audio source.
		/// </summary>
		/// <param name="outputFormat">The output format.</param>
		/// <param name="frameDuration">The duration in which to reframe the audio.</param>
		public AudioSource(AudioFormat outputFormat, int frameDuration)
			: base(outputFormat)
		{
			// A zero or negative duration falls back to the 20 ms default of the one-argument
			// constructor.
			if (frameDuration <= 0)
			{
				frameDuration = 20;
			}

			_ReframerContext = new SoundReframerContext(frameDuration, outputFormat.Config);
			// Each reframed chunk goes through volume handling before it is delivered.
			_ReframerContext.OnFrame += DoRaiseFrame;
		}

		/// <summary>
		/// Controls whether or not to disable timestamp resetting.
		/// </summary>
		public bool DisableTimestampReset
		{
			get
			{
				return _ReframerContext.DisableTimestampReset;
			}
			set
			{
				_ReframerContext.DisableTimestampReset = value;
			}
		}

		/// <summary>
		/// Controls whether or not to force timestamp resetting.
		/// </summary>
		public bool ForceTimestampReset
		{
			get
			{
				return _ReframerContext.ForceTimestampReset;
			}
			set
			{
				_ReframerContext.ForceTimestampReset = value;
			}
		}

		/// <summary>
		/// Controls timestamp resetting.
		/// </summary>
		public int TimestampResetInterval
		{
			get
			{
				return _ReframerContext.TimestampResetInterval;
			}
			set
			{
				_ReframerContext.TimestampResetInterval = value;
			}
		}

		/// <summary>
		/// Gets the duration in which to reframe the audio.
		/// </summary>
		public int FrameDuration
		{
			get
			{
				return _ReframerContext.FrameDuration;
			}
		}

		/// <summary>
		/// Calculates the duration.
		/// </summary>
		/// <param name="dataLength">The data length.</param>
		/// <returns></returns>
		public int CalculateDuration(int dataLength)
		{
			// Requires a non-null OutputFormat.
			return SoundUtility.CalculateDuration(dataLength, OutputFormat.Config);
		}

		/// <summary>
		/// Calculates the duration float.
		/// </summary>
		/// <param name="dataLength">The data length.</param>
		/// <returns></returns>
		public int CalculateDurationFloat(int dataLength)
		{
			return SoundUtility.CalculateDurationFloat(dataLength, OutputFormat.Config);
		}

		/// <summary>
		/// Calculates the duration.
		/// </summary>
		/// <param name="dataLength">The data length.</param>
		/// <param name="config">The configuration settings.</param>
		/// <returns></returns>
		[Obsolete("Use SoundUtility.CalculateDuration instead.")]
		public static int CalculateDuration(int dataLength, AudioConfig config)
		{
			return SoundUtility.CalculateDuration(dataLength, config);
		}

		/// <summary>
		/// Calculates the duration.
		/// </summary>
		/// <param name="dataLength">The data length.</param>
		/// <param name="clockRate">The clock rate.</param>
		/// <param name="channelCount">The channel count.</param>
		/// <returns></returns>
		[Obsolete("Use SoundUtility.CalculateDuration instead.")]
		public static int CalculateDuration(int dataLength, int clockRate, int channelCount)
		{
			return SoundUtility.CalculateDuration(dataLength, clockRate, channelCount);
		}

		/// <summary>
		/// Calculates the duration float.
		/// </summary>
		/// <param name="dataLength">The data length.</param>
		/// <param name="clockRate">The clock rate.</param>
		/// <param name="channelCount">The channel count.</param>
		/// <returns></returns>
		[Obsolete("Use SoundUtility.CalculateDurationFloat instead.")]
		public static int CalculateDurationFloat(int dataLength, int clockRate, int channelCount)
		{
			return SoundUtility.CalculateDurationFloat(dataLength, clockRate, channelCount);
		}

		/// <summary>
		/// Gets the input collection for this element. Return an
		/// instance of IInputCollection with an appropriate instance
		/// type, and it will be populated with instances of IInput
		/// with an appropriate instance type.
		/// </summary>
		/// <param name="output">This element instance.</param>
		/// <returns></returns>
		protected override IAudioInputCollection CreateInputCollection(IAudioOutput output)
		{
			return new IAudioInputCollection(output);
		}

		/// <summary>
		/// Raises a raw frame.
		/// </summary>
		/// <param name="frame">Frame.</param>
		protected override void RaiseFrame(AudioFrame frame)
		{
			// The system timestamp is set before the timestamp. A frame carrying either one ends
			// up with both, and a frame with neither keeps -1 in both.
			TrySetSystemTimestamp(frame);
			TrySetTimestamp(frame);

			// Only the last buffer decides the path. A non-PCM last buffer sends the frame
			// straight on without reframing.
			var buffer = frame.LastBuffer;
			if (buffer.Format.Name != AudioFormat.PcmName)
			{
				buffer = null;
			}

			// can only reframe if PCM format (we can't guarantee we can
			// synthetically generate timestamps from encoded formats).
			if (buffer == null)
			{
				// encoded frames require a timestamp. if the frame was not
				// timestamped and we can't generate timestamps, throw.
				if (frame.Timestamp == -1)
				{
					throw new Exception("Encoded audio requires a timestamp to be specified.");
				}

				// Encoded frames skip the reframer but still pass through DoRaiseFrame.
				DoRaiseFrame(frame);
				return;
			}

			// can only reframe if PCM format (we can't guarantee we can
			// synthetically generate timestamps from encoded formats).
			_ReframerContext.ProcessFrame(frame, buffer);
		}

		/// <summary>
		/// Tries to calculate the system timestamp.
		/// </summary>
		/// <param name="frame">The audio frame.</param>
		/// <returns></returns>
		protected bool TrySetSystemTimestamp(AudioFrame frame)
		{
			if (frame.Timestamp != -1 && frame.SystemTimestamp == -1)
			{
				// update the base timestamp and system timestamp.
				if (_BaseSystemTimestamp == -1)
				{
					_BaseSystemTimestamp = ManagedStopwatch.GetTimestamp();
					_BaseTimestamp = frame.Timestamp;
				}

				// calculate the system timestamp using the source timestamp and base system timestamp.
				frame.SystemTimestamp = MediaFrame<AudioBuffer, AudioBufferCollection, AudioFormat, AudioFrame>.CalculateSystemTimestamp(_BaseSystemTimestamp, frame.Timestamp, OutputFormat.ClockRate, _BaseTimestamp);
			}
			// Returns true whether the value was computed here or was already on the frame.
			return frame.SystemTimestamp >= 0;
		}

		/// <summary>
		/// Tries to calculate the timestamp.
		/// </summary>
		/// <param name="frame">The audio frame.</param>
		/// <returns></returns>
		protected bool TrySetTimestamp(AudioFrame frame)
		{
			if (frame.SystemTimestamp != -1 && frame.Timestamp == -1)
			{
				// update the base system timestamp.
				if (_BaseSystemTimestamp == -1)
				{
					_BaseSystemTimestamp = frame.SystemTimestamp;
				}

				// calculate the timestamp using the source system timestamp and base system timestamp.
				frame.Timestamp = MediaFrame<AudioBuffer, AudioBufferCollection, AudioFormat, AudioFrame>.CalculateTimestamp(_BaseSystemTimestamp, frame.SystemTimestamp, OutputFormat.ClockRate);
			}
			// Returns true whether the value was computed here or was already on the frame.
			return frame.Timestamp >= 0;
		}
		
		private void DoRaiseFrame(AudioFrame frame)
		{
			// Gain is applied only to PCM output that has a PCM buffer. At a volume of exactly 1
			// the step is skipped.
			if (OutputFormat.IsPcm)
			{
				var buffer = frame.GetBuffer(AudioFormat.PcmName);
				if (buffer != null && Volume != 1)
				{
					buffer.ApplyGain(Volume);
				}
			}

			// This calls the base RaiseFrame, not the override. Reframed chunks are therefore
			// delivered to the inputs without being stamped or reframed again.
			base.RaiseFrame(frame);
		}
	}
}
