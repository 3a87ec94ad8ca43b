namespace VALMEBEX.IceLink.Ice {
	/// <summary>
	/// Defines the ICE negotiation component being considered.
	/// </summary>
	internal enum Component {
		/// <summary>
		/// The RTCP/RTP component to do RTCP/RTP communication.
		/// </summary>
		Rtp = 1,

		/// <summary>
		/// The RTCP component to do RTCP/RTP communication.
		/// </summary>
		Rtcp = 2
	}
}
