using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp.Ice {
	/// <summary>
	/// Defines constants for the network protocol.
	/// </summary>
	[ComVisible(true)]
	public static class NetworkProtocol {

		/// <summary>
		/// User Datagram Protocol.
		/// </summary>
		public static string Udp { get { return "udp"; } }

		/// <summary>
		/// Transmission Control Protocol.
		/// </summary>
		public static string Tcp { get { return "tcp"; } }

	}

}
