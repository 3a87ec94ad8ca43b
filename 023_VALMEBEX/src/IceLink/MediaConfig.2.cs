using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	
	/// <summary>
	/// Encapsulates the format of a media stream.
	/// </summary>
	[ComVisible(true)]
	public abstract class MediaConfig {

		/// <summary>
		/// The media stream clock rate.
		/// </summary>
		public int ClockRate { get; private set; }

		/// <summary>
		/// Constructs a new media configuration.
		/// </summary>
		/// <param name="clockRate">The media stream clock rate.</param>
		public MediaConfig(int clockRate) { ClockRate = clockRate; }

	}

}
