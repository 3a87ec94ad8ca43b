using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// A UDP media component of a session description.
	/// </summary>
	[ComVisible(true)]
	public class UdpMedia : Media
	{
		/// <summary>
		/// Represents the value of a transport protocol for this media type.
		/// </summary>
		public static string UdpTransportProtocol
		{
			get
			{
				// This is the protocol token written into the media line, and it is lowercase,
				// unlike the RTP and SCTP profile names.
				return "udp";
			}
		}

		/// <summary>
		/// Creates a new UDP media component of a session description.
		/// </summary>
		/// <param name="mediaType">The media type.</param>
		/// <param name="transportPort">The transport port.</param>
		/// <param name="formatDescription">The format description.</param>
		public UdpMedia(string mediaType, int transportPort, string formatDescription)
			: base(mediaType, transportPort, UdpTransportProtocol, formatDescription)
		{
		}
	}
}
