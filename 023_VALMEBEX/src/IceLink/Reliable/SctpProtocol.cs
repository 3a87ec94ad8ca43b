namespace VALMEBEX.IceLink.Reliable {
	/// <summary>
	/// Specifies the SCTP protocol to use.
	/// </summary>
	internal enum SctpProtocol {
		/// <summary>
		/// Sole protocol option; a default zero value matches no member.
		/// </summary>
		RtcDataChannelSctpProtocol = 1
	}
}
