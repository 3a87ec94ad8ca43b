namespace VALMEBEX.IceLink.G711
{
	/// <summary>
	/// G.711 format.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public abstract class Format : VALMEBEX.IceLink.AudioFormat
	{
		/// <summary>
		/// Default clock rate.
		/// </summary>
		public static int DefaultClockRate
		{
			get
			{
				return 8000;
			}
		}

		/// <summary>
		/// Default channel count.
		/// </summary>
		public static int DefaultChannelCount
		{
			get
			{
				return 1;
			}
		}

		/// <summary>
		/// The default <see cref="AudioConfig"/>.
		/// </summary>
		public static AudioConfig DefaultConfig
		{
			get
			{
				return new AudioConfig(Format.DefaultClockRate, Format.DefaultChannelCount);
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Format"/> class.
		/// </summary>
		/// <param name="name">Name.</param>
		/// <param name="clockRate">Clock rate.</param>
		/// <param name="channelCount">Number of audio channels.</param>
		public Format(string name, int clockRate, int channelCount)
			: base(name, clockRate, channelCount)
		{
			// G.711 always runs at a fixed bitrate, which subclasses inherit from this
			// constructor.
			this.IsFixedBitrate = true;
		}
	}
}
