using System;
using System.Linq;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An audio buffer, which contains audio data in a specific format.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public partial class AudioBuffer : MediaBuffer<AudioFormat, AudioBuffer>
	{
		/// <summary>
		/// Starts at 1 so the product of applied gains is tracked from unity.
		/// </summary>
		private double _Gain = 1;

		/// <summary>
		/// The last-applied gain to this buffer.
		/// </summary>
		public double Gain
		{
			get
			{
				return _Gain;
			}
			internal set
			{
				_Gain = value;
			}
		}

		/// <summary>
		/// Indicates whether or not this buffer was generated using a PLC operation. If this
		/// value is true, it means that it was not decoded directly from media. In AEC, the
		/// buffer should not be played on the speaker and set to this value to true.
		/// </summary>
		public bool GeneratedByPlc { get; set; }

		/// <summary>
		/// Apply the specified gain to the audio samples. This will only apply when IsPcm == true.
		/// </summary>
		/// <param name="gain">The gain.</param>
		public void ApplyGain(double gain)
		{
			if (IsPcm)
			{
				// A gain of 1 is skipped entirely, leaving samples and the recorded gain
				// unchanged.
				if (gain != 1)
				{
					foreach (DataBuffer dataBuffer in DataBuffers)
					{
						// Samples are read as 16-bit signed values two bytes apart; an odd
						// trailing byte is ignored only if the read at the last index fails, so
						// buffers are assumed to have even length.
						for (int i = 0; i < dataBuffer.Length; i += 2)
						{
							double sample = dataBuffer.Read16Signed(i);
							sample *= gain;
							// Clamped before the cast, since casting an out-of-range double to
							// short would not saturate.
							if (sample > Int16.MaxValue)
							{
								sample = Int16.MaxValue;
							}
							if (sample < Int16.MinValue)
							{
								sample = Int16.MinValue;
							}
							dataBuffer.Write16((short)sample, i);
						}
					}
					// Gains multiply: applying 2 then 0.5 leaves Gain at 1, although clipped
					// samples are not restored.
					_Gain *= gain;
				}
			}
			else
			{
				throw new Exception("Only PCM audio buffers can have their gain adjusted.");
			}
		}

		/// <summary>
		/// Is this audio signal PCM encoded?
		/// </summary>
		public bool IsPcm
		{
			get
			{
				AudioFormat format = Format;
				return format != null && format.IsPcm;
			}
		}

		/// <summary>
		/// Is this audio signal PCMU encoded?
		/// </summary>
		public bool IsPcmu
		{
			get
			{
				AudioFormat format = Format;
				return format != null && format.IsPcmu;
			}
		}

		/// <summary>
		/// Is this audio signal PCMA encoded?
		/// </summary>
		public bool IsPcma
		{
			get
			{
				AudioFormat format = Format;
				return format != null && format.IsPcma;
			}
		}

		/// <summary>
		/// Is this audio signal Opus encoded?
		/// </summary>
		public bool IsOpus
		{
			get
			{
				AudioFormat format = Format;
				return format != null && format.IsOpus;
			}
		}

		/// <summary>
		/// Is this audio signal DTMF encoded?
		/// </summary>
		public bool IsDtmf
		{
			get
			{
				AudioFormat format = Format;
				return format != null && format.IsDtmf;
			}
		}

		/// <summary>
		/// Calculates the raw signal level directly from the underlying L16
		/// data sample. The level will be between 0 and 1. This will only
		/// apply when IsPcm == true.
		/// </summary>
		public double CalculateLevel()
		{
			// Unlike IsPcm, this reads Format directly, so a null format throws rather than
			// reporting non-PCM.
			if (Format.IsPcm)
			{
				double sum = 0;
				long count = 0;
				foreach (DataBuffer dataBuffer in DataBuffers)
				{
					// Count is in samples, two bytes each, across all buffers and channels.
					count += (dataBuffer.Length / 2);
					for (int i = 0; i < dataBuffer.Length; i += 2)
					{
						short sample = (short)dataBuffer.Read16Signed(i);
						sum += MathAssistant.Pow(SoundUtility.FloatFromShort(sample), 2);
					}
				}
				// Root mean square of samples scaled to floats; with no samples count is zero and
				// the result is NaN.
				return MathAssistant.Sqrt(sum / count);
			}
			else
			{
				throw new Exception("Only PCM audio buffers can have their level calculated.");
			}
		}

		private bool _IsMuted = false;

		/// <summary>
		/// Whether or not this track has been muted. This will only
		/// apply when IsPcm == true.
		/// </summary>
		public override bool IsMuted
		{
			get
			{
				return _IsMuted;
			}
		}

		internal void SetIsMuted(bool value)
		{
			_IsMuted = value;
		}

		/// <summary>
		/// Mutes the track. Returns false if IsPcm == false. Calling Mute on a buffer that
		/// has already been muted will have no effect.
		/// </summary>
		public override bool Mute()
		{
			// A muted buffer returns true without touching data, even if its format is no longer
			// PCM.
			if (!_IsMuted)
			{
				if (Format.IsPcm)
				{
					foreach (DataBuffer dataBuffer in DataBuffers)
					{
						// Zeroing the bytes is silence for linear PCM.
						dataBuffer.Set(0);
					}
				}
				else
				{
					return false;
				}
				_IsMuted = true;
			}
			return true;
		}

		/// <summary>
		/// Creates an instance of <c>AudioBuffer</c>.
		/// </summary>
		protected AudioBuffer()
		{ }

		/// <summary>
		/// Creates an instance of <c>AudioBuffer</c>.
		/// </summary>
		/// <param name="dataBuffer">The data buffer.</param>
		/// <param name="format">The format.</param>
		public AudioBuffer(DataBuffer dataBuffer, AudioFormat format)
			: base(dataBuffer, format)
		{
			InitBuffer();
		}

		/// <summary>
		/// Creates an instance of <c>AudioBuffer</c>.
		/// </summary>
		/// <param name="dataBuffers">The data buffers.</param>
		/// <param name="format">The format.</param>
		public AudioBuffer(DataBuffer[] dataBuffers, AudioFormat format)
			: base(dataBuffers, format)
		{
			InitBuffer();
		}

		private void InitBuffer()
		{
			foreach (DataBuffer dataBuffer in DataBuffers)
			{
				// The format's byte order wins; mismatched buffers are logged and switched, not
				// rejected.
				if (Format.LittleEndian && !dataBuffer.LittleEndian)
				{
					Log.Warn(String.Format("Format ({0}) requires little endian, but data buffer is big endian. Will switch data buffer to little endian.", Format.FullName));
				}
				else if (!Format.LittleEndian && dataBuffer.LittleEndian)
				{
					Log.Warn(String.Format("Format ({0}) requires big endian, but data buffer is little endian. Will switch data buffer to big endian.", Format.FullName));
				}
				dataBuffer.LittleEndian = Format.LittleEndian;
			}
		}

		/// <summary>
		/// Clones the audio buffer.
		/// </summary>
		public override AudioBuffer Clone()
		{
			AudioBuffer clone = base.Clone();
			// Gain and mute state live in this class, so the base clone does not carry them.
			clone._Gain = _Gain;
			clone._IsMuted = _IsMuted;
			return clone;
		}

		/// <summary>
		/// Overridable method to create a custom instance of this class.
		/// </summary>
		protected override AudioBuffer CreateInstance()
		{
			// Used by the base class clone, which needs an instance of the concrete type.
			return new AudioBuffer();
		}

		/// <summary>
		/// Gets the minimum buffer length needed to pack a buffer of the specified duration
		/// in the specified format.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="config">The format.</param>
		public static int GetMinimumBufferLength(int duration, AudioConfig config)
		{
			return GetMinimumBufferLength(duration, config.ClockRate, config.ChannelCount);
		}

		/// <summary>
		/// Gets the minimum buffer length needed to pack a buffer of the specified duration
		/// in the specified format.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="clockRate">The desired clock rate.</param>
		/// <param name="channelCount">The desired channel count.</param>
		public static int GetMinimumBufferLength(int duration, int clockRate, int channelCount)
		{
			return SoundUtility.CalculateDataLength(duration, clockRate, channelCount);
		}

		/// <summary>
		/// Creates a silence buffer.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="config">The format.</param>
		public static AudioBuffer CreateSilence(int duration, AudioConfig config)
		{
			return CreateSilence(duration, config.ClockRate, config.ChannelCount);
		}

		/// <summary>
		/// Creates a silence buffer.
		/// </summary>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="clockRate">The desired clock rate.</param>
		/// <param name="channelCount">The desired channel count.</param>
		public static AudioBuffer CreateSilence(int duration, int clockRate, int channelCount)
		{
			// The buffer is allocated as little endian and left zero-filled, which is silence for
			// PCM.
			return new AudioBuffer(DataBuffer.Allocate(GetMinimumBufferLength(duration, clockRate, channelCount), true), new VALMEBEX.IceLink.Pcm.Format(clockRate, channelCount));
		}

		/// <summary>
		/// Creates an audio buffer that is non-silent.
		/// </summary>
		/// <param name="timestamp">The desired timestamp (used to index the sine wave we generate).</param>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="config">The format.</param>
		public static AudioBuffer CreateSound(long timestamp, int duration, AudioConfig config)
		{
			return CreateSound(timestamp, duration, config.ClockRate, config.ChannelCount);
		}

		/// <summary>
		/// Creates an audio buffer that is non-silent.
		/// </summary>
		/// <param name="timestamp">The desired timestamp (used to index the sine wave we generate).</param>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="clockRate">The desired clock rate.</param>
		/// <param name="channelCount">The desired channel count.</param>
		public static AudioBuffer CreateSound(long timestamp, int duration, int clockRate, int channelCount)
		{
			// use 440 Hz with amplitude of 16384 (half of maximum for PCM type)
			return CreateSound(timestamp, duration, clockRate, channelCount, 440.0f);
		}

		/// <summary>
		/// Creates an audio buffer that is non-silent.
		/// </summary>
		/// <param name="timestamp">The desired timestamp (used to index the sine wave we generate).</param>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="config">The format.</param>
		/// <param name="frequency">The waveform frequency.</param>
		public static AudioBuffer CreateSound(long timestamp, int duration, AudioConfig config, float frequency)
		{
			return CreateSound(timestamp, duration, config.ClockRate, config.ChannelCount, frequency);
		}

		/// <summary>
		/// Creates an audio buffer that is non-silent.
		/// </summary>
		/// <param name="timestamp">The desired timestamp (used to index the sine wave we generate).</param>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="clockRate">The desired clock rate.</param>
		/// <param name="channelCount">The desired channel count.</param>
		/// <param name="frequency">The waveform frequency.</param>
		public static AudioBuffer CreateSound(long timestamp, int duration, int clockRate, int channelCount, float frequency)
		{
			// use amplitude of 16384 (half of maximum for PCM type)
			return CreateSound(timestamp, duration, clockRate, channelCount, frequency, 16384);
		}

		/// <summary>
		/// Creates an audio buffer that is non-silent.
		/// </summary>
		/// <param name="timestamp">The desired timestamp (used to index the sine wave we generate).</param>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="config">The desired format.</param>
		/// <param name="frequency">The waveform frequency.</param>
		/// <param name="amplitude">The waveform amplitude (maximum 32767 for 16-bit).</param>
		public static AudioBuffer CreateSound(long timestamp, int duration, AudioConfig config, float frequency, int amplitude)
		{
			return CreateSound(timestamp, duration, config.ClockRate, config.ChannelCount, frequency, amplitude);
		}

		/// <summary>
		/// Creates an audio buffer that is non-silent.
		/// </summary>
		/// <param name="timestamp">The desired timestamp (used to index the sine wave we generate).</param>
		/// <param name="duration">The duration in milliseconds.</param>
		/// <param name="clockRate">The desired clock rate.</param>
		/// <param name="channelCount">The desired channel count.</param>
		/// <param name="frequency">The waveform frequency.</param>
		/// <param name="amplitude">The waveform amplitude (maximum 32767 for 16-bit).</param>
		public static AudioBuffer CreateSound(long timestamp, int duration, int clockRate, int channelCount, float frequency, int amplitude)
		{
			// Phase step per sample in radians, for example 440 Hz at 48000 Hz is about 0.0576.
			double rad = 2 * MathAssistant.Pi * frequency / clockRate;
			// Samples per channel, for example 8000 Hz over 20 ms gives 160; integer division
			// drops any fraction.
			int sampFreq = clockRate * duration / 1000;

			DataBuffer dataBuffer = DataBuffer.Allocate(GetMinimumBufferLength(duration, clockRate, channelCount), true);
			int index = 0;
			for (int i = 0; i < sampFreq; i++)
			{
				// The phase comes from the timestamp, so consecutive buffers made with advancing
				// timestamps join without a jump.
				short value = (short)(amplitude * MathAssistant.Sin(rad * timestamp));
				timestamp++;
				// This check only passes once timestamp equals Int64.MaxValue, resetting before
				// any further increment.
				if (timestamp >= Int64.MaxValue)
				{
					timestamp = 0;
				}
				// The same sample is written to every channel, interleaved.
				for (int c = 0; c < channelCount; c++)
				{
					dataBuffer.Write16(value, index);
					index += 2;
				}
			}
			return new AudioBuffer(dataBuffer, new VALMEBEX.IceLink.Pcm.Format(clockRate, channelCount));
		}
	}
}
