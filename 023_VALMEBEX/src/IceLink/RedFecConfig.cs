using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Class containing all available configuration options for RED and FEC Support.
	/// </summary>
	[ComVisible(true)]
	public class RedFecConfig
	{
		/// <summary>
		/// Minimum number of reports must be received from the remote client regarding packets lost.
		/// </summary>
		internal int MinimumReportsBeforeFec
		{
			get { return _MinimumReportsBeforeFec; }
			set { _MinimumReportsBeforeFec = value; }
		}
		/// <summary>
		/// Defaults to 2 reports.
		/// </summary>
		private int _MinimumReportsBeforeFec = 2;

		/// <summary>
		/// Minimum percentage of packets that must be lost to enable RED and FEC.
		/// </summary>
		public int ActivationThreshold
		{
			get { return _ActivationThreshold; }
			// Clamped to the range 0 to 100. For example, 150 becomes 100 and -3 becomes 0.
			set { _ActivationThreshold = MathAssistant.Max(MathAssistant.Min(value, 100), 0); }
		}
		private int _ActivationThreshold = 5;

		/// <summary>
		/// True if use of RED and FEC is disabled even if reports of more lost packets are received.
		/// </summary>
		public bool Disabled
		{
			get;
			internal set;
		}

		/// <summary>
		/// True if it is likely that packet loss will be "bursty" like on a mobile device, meaning a chunk of 
		/// contiguous packets are frequently lost.
		/// </summary>
		public bool Bursty
		{
			get;
			set;
		}

		/// <summary>
		/// Parameters for FEC specific to frames that are Key Frames (AKA I Frames).
		/// </summary>
		public FecProtectionParameters KeyFrameParameters
		{
			get;
			set;
		}

		/// <summary>
		/// Parameters for FEC specific to frames that are not Key Frames (AKA P Frames).
		/// </summary>
		public FecProtectionParameters DeltaParameters
		{
			get;
			set;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="RedFecConfig"/> class.
		/// </summary>
		public RedFecConfig()
		{
			// RED and FEC start disabled. The setter is internal, so public callers cannot switch
			// them on through this property.
			Disabled = true;
			// The default follows whether the platform reports itself as mobile. Callers can
			// override it.
			Bursty = Platform.Instance.IsMobile;
		}
	}
}
