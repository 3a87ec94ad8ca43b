using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a frame of audio.
	/// </summary>
	[ComVisible(true)]
	public class AudioFrame : MediaFrame<AudioBuffer, AudioBufferCollection, AudioFormat, AudioFrame>
	{
		private int _Duration;

		/// <summary>
		/// The duration of the frame in milliseconds.
		/// </summary>
		public int Duration
		{
			get
			{
				// -1 means the duration is unknown. It is then worked out from the PCM buffer's
				// length and cached. If there is no PCM buffer it stays -1.
				if (_Duration == -1)
				{
					var buffer = GetBuffer(AudioFormat.PcmName);

					if (buffer != null)
					{
						_Duration = SoundUtility.CalculateDuration(buffer.DataBuffer.Length, buffer.Format.Config);
					}
				}

				return _Duration;
			}
			set
			{
				_Duration = value;
			}
		}

		/// <summary>
		/// Creates a new instance of an audio frame.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		public AudioFrame(int duration)
		{
			Duration = duration;
		}

		/// <summary>
		/// Creates a new instance of an audio frame.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="buffer">The buffer.</param>
		public AudioFrame(int duration, AudioBuffer buffer)
			: base(buffer)
		{
			Duration = duration;
		}

		/// <summary>
		/// Creates a new instance of an audio frame.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="buffers">The buffers.</param>
		public AudioFrame(int duration, AudioBuffer[] buffers)
			: base(buffers)
		{
			Duration = duration;
		}

		/// <summary>
		/// Clones this instance.
		/// </summary>
		/// <returns></returns>
		public override AudioFrame Clone()
		{
			var clone = base.Clone();
			// Reading Duration here first works out a still-unknown value, so the clone carries a
			// real duration whenever a PCM buffer exists.
			clone.Duration = Duration;
			return clone;
		}

		/// <summary>
		/// Creates a new instance of AudioFrame. Used internally by library code.
		/// </summary>
		/// <returns></returns>
		public override AudioFrame CreateInstance()
		{
			// -1 leaves the duration to be derived from the PCM buffer once one is added.
			return new AudioFrame(-1);
		}

		/// <summary>
		/// Creates a new instance of AudioBufferCollection. Used internally by library code.
		/// </summary>
		/// <returns></returns>
		protected override AudioBufferCollection CreateMediaBufferCollection()
		{
			return new AudioBufferCollection();
		}

		/// <summary>
		/// Returns the frame name.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			return "Audio Frame (" + Duration.ToString() + "ms)";
		}

		/// <summary>
		/// Calculates the timestamp delta.
		/// </summary>
		/// <param name="duration">The duration.</param>
		/// <param name="clockRate">The clock rate.</param>
		/// <returns></returns>
		public static int CalculateTimestampDelta(int duration, int clockRate)
		{
			// Multiplying before dividing keeps precision, and the division truncates. For
			// example, 48000 Hz over 20 ms gives 48000 * 20 / 1000 = 960 ticks, and 44100 Hz over
			// 1 ms gives 44, not 44.1.
			return clockRate * duration / Constants.MillisecondsPerSecond;
		}

		/// <summary>
		/// Generates a frame of PCM audio.
		/// </summary>
		/// <returns></returns>
		public static AudioFrame GeneratePcmFrame(int duration, AudioConfig config)
		{
			// The buffer is sized so that its PCM length matches the duration under this config.
			return new AudioFrame(duration, new AudioBuffer(DataBuffer.Allocate(SoundUtility.CalculateDataLength(duration, config), true), new VALMEBEX.IceLink.Pcm.Format(config)));
		}
	}
}
