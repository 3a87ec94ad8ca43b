namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a base audio sink, which can be used to play audio.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class AudioSink
		: MediaSink<IAudioOutput, IAudioOutputCollection, IAudioInput, AudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>,
		IAudioInput
	{
		double _Gain = 1.0;
		/// <summary>
		/// Gets or sets the gain factor. The default value is 1.0.
		/// </summary>
		public double Gain
		{
			get { return _Gain; }
			// Negative values become 0, and there is no upper limit.
			set { _Gain = MathAssistant.Max(value, 0); }
		}

		/// <summary>
		/// Gets the config.
		/// </summary>
		public AudioConfig Config
		{
			get
			{
				var inputFormat = InputFormat;
				if (inputFormat != null)
				{
					return inputFormat.Config;
				}
				return null;
			}
		}

		public AudioSink()
		{
		}

		/// <summary>
		/// Creates an audio sink.
		/// </summary>
		/// <param name="inputFormat">Input format.</param>
		public AudioSink(AudioFormat inputFormat)
			: base(inputFormat)
		{
		}

		protected override IAudioOutputCollection CreateOutputCollection(IAudioInput input)
		{
			return new IAudioOutputCollection(input);
		}

		public override bool ProcessFrame(AudioFrame frame)
		{
			if (InputFormat.IsPcm)
			{
				var buffer = frame.GetBuffer(AudioFormat.PcmName);
				if (buffer != null && Gain != 1.0)
				{
					// The frame's PCM buffer is scaled in place before the base handles it.
					buffer.ApplyGain(Gain);
				}
			}

			return base.ProcessFrame(frame);
		}
	}
}
