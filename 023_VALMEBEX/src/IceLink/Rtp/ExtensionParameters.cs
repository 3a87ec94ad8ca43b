namespace VALMEBEX.IceLink.Rtp
{
	/// <summary>
	/// You can enable supported extensions. Note that your client (browser or server) must match 
	/// your configuration and support the extension for the extension to work properly.
	/// </summary>
	internal class ExtensionParameters : IExtensionParameters
	{
		private StreamDirection _AbsoluteSenderTimeDirection = StreamDirection.Unset;

		/// <summary>
		/// The direction of the "Absolute Sender Time" RTP header extension. Absolute
		/// sender time gives the sender's system time. This extension is used for
		/// delay-based congestion control (very experimental).
		/// </summary>
		public StreamDirection AbsoluteSenderTimeDirection
		{
			get
			{
				return _AbsoluteSenderTimeDirection;
			}
			set
			{
				_AbsoluteSenderTimeDirection = value;
			}
		}

		private StreamDirection _SdesMidDirection = StreamDirection.Unset;

		/// <summary>
		/// The direction of the "Media Identification" RTP header extension. Media
		/// identification allows multiplexed streams to be re-assembled in the receiver
		/// and is generally used for browser BUNDLE support (experimental).
		/// </summary>
		public StreamDirection SdesMidDirection
		{
			get
			{
				return _SdesMidDirection;
			}
			set
			{
				_SdesMidDirection = value;
			}
		}

		private StreamDirection _SdesRtpStreamIdDirection = StreamDirection.Unset;

		public StreamDirection SdesRtpStreamIdDirection
		{
			get
			{
				return _SdesRtpStreamIdDirection;
			}
			set
			{
				_SdesRtpStreamIdDirection = value;
			}
		}

		private StreamDirection _SdesRepairedRtpStreamIdDirection = StreamDirection.Unset;

		public StreamDirection SdesRepairedRtpStreamIdDirection
		{
			get
			{
				return _SdesRepairedRtpStreamIdDirection;
			}
			set
			{
				_SdesRepairedRtpStreamIdDirection = value;
			}
		}

		/// <summary>
		/// The experimental extension registry.
		/// </summary>
		public HeaderExtensionRegistry RtpHeaderExtensionRegistry { get; set; }

		public ExtensionParameters()
		{
			RtpHeaderExtensionRegistry = new HeaderExtensionRegistry();
		}
	}
}
