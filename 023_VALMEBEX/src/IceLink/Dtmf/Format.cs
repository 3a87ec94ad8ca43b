namespace VALMEBEX.IceLink.Dtmf
{
	/// <summary>
	/// DTMF format.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class Format : VALMEBEX.IceLink.AudioFormat
	{
		/// <summary>
		/// Default clock rate.
		/// </summary>
		public static int DefaultClockRate
		{
			get
			{
				// Tone events default to an 8000 Hz clock, which Sender and Receiver use when
				// built without a clock rate.
				return 8000;
			}
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public Format()
			: this(Format.DefaultClockRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Format"/> class.
		/// </summary>
		/// <param name="clockRate">Clock rate.</param>
		public Format(int clockRate)
			: base(VALMEBEX.IceLink.AudioFormat.DtmfName, clockRate, 1)
		{
			// always fixed bitrate
			this.IsFixedBitrate = true;

			// skip encoding and decoding
			this.IsInjected = true;
		}
	}
}
